Friend Module Helper

    ''' <summary>
    ''' Returns the image embedded in the library under the given name (Resources\name.png).
    ''' </summary>
    Friend Function GetImage(ByVal name As String) As Image
        Return Image.FromStream(GetType(Helper).Assembly.GetManifestResourceStream(name & ".png"))
    End Function

End Module
