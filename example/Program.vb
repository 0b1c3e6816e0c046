''' <summary>
''' Builds a small window with three animated buttons and a click counter label, then runs it until
''' the window closes; only the first button has a handler.
''' </summary>
Module Program

    Private clicks As Integer = 0

    Sub Main()
        Dim form As New Form With {.Text = "AnimationButton", .ClientSize = New Size(300, 190)}
        Dim label As New Label With {.Location = New Point(20, 150), .AutoSize = True, .Text = "Clicks: 0"}

        Dim save As New AnimationButton With {.Location = New Point(20, 20), .Size = New Size(127, 29), .Text = "Save note", .ToolTipString = "Saves the note"}
        ' Each click adds one to the module-level count and rewrites the label, so the third click
        ' shows "Clicks: 3".
        save.EventHandler = Sub(sender, e)
                                clicks += 1
                                label.Text = "Clicks: " & clicks
                            End Sub

        Dim pin As New AnimationButton With {.Location = New Point(20, 60), .Size = New Size(127, 29), .Text = "Pin", .HoldOnClicks = True}
        Dim locked As New AnimationButton With {.Location = New Point(20, 100), .Size = New Size(127, 29), .Text = "Locked", .Enabled = False}

        form.Controls.AddRange(New Control() {save, pin, locked, label})
        Application.Run(form)
    End Sub

End Module
