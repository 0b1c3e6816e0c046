''' <summary>
''' Form-designer support for AnimationButton, built on the parent-control designer, which lets the
''' button be selected, moved and resized from every edge and corner.
''' </summary>
Friend Class AnimationDesigner
    Inherits System.Windows.Forms.Design.ParentControlDesigner

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property SelectionRules() As System.Windows.Forms.Design.SelectionRules
        Get
            Return System.Windows.Forms.Design.SelectionRules.AllSizeable Or System.Windows.Forms.Design.SelectionRules.Visible Or System.Windows.Forms.Design.SelectionRules.Moveable
        End Get
    End Property
End Class
