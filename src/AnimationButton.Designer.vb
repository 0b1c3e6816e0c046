Partial Friend Class AnimationButton

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
            timer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.pb = New System.Windows.Forms.PictureBox
        Me.tooltip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'pb
        '
        Me.pb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pb.Location = New System.Drawing.Point(0, 0)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(75, 23)
        Me.pb.TabIndex = 0
        Me.pb.TabStop = False
        Me.Controls.Add(Me.pb)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pb As System.Windows.Forms.PictureBox
    Friend WithEvents tooltip As System.Windows.Forms.ToolTip

End Class
