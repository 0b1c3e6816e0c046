Public Class AnimationButtonTests

    Private Shared ReadOnly IdleColor As Color = Color.FromArgb(176, 208, 240)

    ''' <summary>The face's colour at (x, y), away from the edges that the scaling softens.</summary>
    Private Shared Function FaceAt(ByVal btn As AnimationButton, ByVal x As Integer, ByVal y As Integer) As Color
        Return CType(btn.pb.Image, Bitmap).GetPixel(x, y)
    End Function

    Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
        Assert.True(Math.Abs(CInt(expected.R) - actual.R) <= 4 AndAlso Math.Abs(CInt(expected.G) - actual.G) <= 4 AndAlso Math.Abs(CInt(expected.B) - actual.B) <= 4, $"expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub NewButtonShowsIdleFaceWithCentredText()
        Using form As New Form, btn As New AnimationButton
            btn.Size = New Size(127, 29)
            btn.Text = "Save note"
            form.Controls.Add(btn)
            form.Show()
            AssertColor(IdleColor, FaceAt(btn, 5, 14))
            Dim left As Integer = btn.Width, right As Integer = -1
            For x As Integer = 2 To btn.Width - 3
                For y As Integer = 2 To btn.Height - 3
                    If FaceAt(btn, x, y).R < 100 Then left = Math.Min(left, x) : right = Math.Max(right, x)
                Next
            Next
            Assert.True(right > left, "no text drawn")
            Assert.InRange((left + right) / 2.0, btn.Width / 2.0 - 4, btn.Width / 2.0 + 4)
        End Using
    End Sub

End Class
