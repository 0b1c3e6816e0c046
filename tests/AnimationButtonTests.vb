''' <summary>
''' Tests AnimationButton by driving its inner face directly. The helpers call the face's protected
''' mouse methods through reflection, step the animation by calling OnTick by hand, and read pixels
''' from the face image. Colours are checked with a small tolerance for each channel. Because every
''' test advances the timer itself, tick counts and final colours do not depend on real time.
''' </summary>
Public Class AnimationButtonTests

    ''' <summary>
    ''' These are the expected face colours. They are always compared through AssertColor, so small
    ''' drift from image smoothing still passes.
    ''' </summary>
    Private Shared ReadOnly IdleColor As Color = Color.FromArgb(176, 208, 240)
    Private Shared ReadOnly FocusColor As Color = Color.FromArgb(255, 208, 96)
    Private Shared ReadOnly PressedColor As Color = Color.FromArgb(64, 112, 208)
    Private Shared ReadOnly DisabledColor As Color = Color.FromArgb(160, 160, 160)
    Private Shared ReadOnly LeftPress As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)

    ''' <summary>The face's colour at (x, y), away from the edges that the scaling softens.</summary>
    Private Shared Function FaceAt(ByVal btn As AnimationButton, ByVal x As Integer, ByVal y As Integer) As Color
        ' Reads from the face's current image, so it throws a cast error if that image is not a
        ' Bitmap.
        Return CType(btn.pb.Image, Bitmap).GetPixel(x, y)
    End Function

    ''' <summary>Raises one of pb's protected On... methods, as the mouse over the face would.</summary>
    Private Shared Sub Raise(ByVal btn As AnimationButton, ByVal method As String, ByVal e As EventArgs)
        ' The lookup is on Control, so Invoke runs whatever override the face's type has. A
        ' misspelt name makes GetMethod return Nothing, and the call then throws.
        GetType(Control).GetMethod(method, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(btn.pb, New Object() {e})
    End Sub

    ''' <summary>Ticks the timer until it stops; returns the number of ticks.</summary>
    Private Shared Function TickUntilStopped(ByVal btn As AnimationButton) As Integer
        Dim ticks As Integer = 0
        ' The cap of 100 ends the loop even if the timer never stops, so a stuck animation shows
        ' up as a wrong count instead of a hang.
        While btn.timer.Enabled AndAlso ticks < 100
            btn.OnTick(btn.timer, EventArgs.Empty)
            ticks += 1
        End While
        Return ticks
    End Function

    Private Shared Sub AssertColor(ByVal expected As Color, ByVal actual As Color)
        ' Each channel may differ by up to 4: for expected (176, 208, 240), an actual (180, 205,
        ' 240) passes while (181, 208, 240) fails.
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
            ' Skips a two-pixel border and records the leftmost and rightmost columns whose red
            ' channel is below 100, which are taken as text pixels.
            For x As Integer = 2 To btn.Width - 3
                For y As Integer = 2 To btn.Height - 3
                    If FaceAt(btn, x, y).R < 100 Then left = Math.Min(left, x) : right = Math.Max(right, x)
                Next
            Next
            Assert.True(right > left, "no text drawn")
            ' The text's midpoint must lie within 4 pixels of the centre: for width 127 that range
            ' is 59.5 to 67.5.
            Assert.InRange((left + right) / 2.0, btn.Width / 2.0 - 4, btn.Width / 2.0 + 4)
        End Using
    End Sub

    <Fact>
    Public Sub HoverFadesFocusInAndOutBackToIdle()
        Using btn As New AnimationButton
            Dim entered, left As Integer
            ' Counting the button's own MouseEnter and MouseLeave shows that each event raised on
            ' the face reaches the button exactly once.
            AddHandler btn.MouseEnter, Sub() entered += 1
            AddHandler btn.MouseLeave, Sub() left += 1
            Raise(btn, "OnMouseEnter", EventArgs.Empty)
            Assert.True(btn.timer.Enabled)
            ' The fade in takes 4 ticks and the fade back out takes 13, so the two directions are
            ' not symmetric.
            Assert.Equal(4, TickUntilStopped(btn))
            AssertColor(FocusColor, FaceAt(btn, 5, 10))
            Raise(btn, "OnMouseLeave", EventArgs.Empty)
            Assert.Equal(13, TickUntilStopped(btn))
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
            Assert.False(btn.timer.Enabled)
            Assert.Equal(1, entered)
            Assert.Equal(1, left)
        End Using
    End Sub

    <Fact>
    Public Sub DesignSurfaceGivesAnimationDesigner()
        Using surface As New System.ComponentModel.Design.DesignSurface()
            surface.BeginLoad(GetType(Form))
            Dim host = CType(surface.GetService(GetType(System.ComponentModel.Design.IDesignerHost)), System.ComponentModel.Design.IDesignerHost)
            Dim btn As New AnimationButton
            host.Container.Add(btn)
            Dim designer = Assert.IsType(Of AnimationDesigner)(host.GetDesigner(btn))
            ' Only sizing, moving and visibility are allowed, so adding or removing any other
            ' selection rule fails this equality.
            Assert.Equal(Design.SelectionRules.AllSizeable Or Design.SelectionRules.Visible Or Design.SelectionRules.Moveable, designer.SelectionRules)
        End Using
    End Sub

    <Fact>
    Public Sub EnabledAndVisibleRepaintTheirFaces()
        Using btn As New AnimationButton
            btn.Enabled = False
            AssertColor(DisabledColor, FaceAt(btn, 5, 10))
            btn.Enabled = True
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
            ' After a press, hiding and then showing the button must bring back the idle face, not
            ' the pressed one.
            Raise(btn, "OnMouseDown", LeftPress)
            btn.Visible = False
            btn.Visible = True
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
        End Using
    End Sub

    <Fact>
    Public Sub LeftPressClicksAndShowsPressedFaceOtherButtonsAreIgnored()
        Using btn As New AnimationButton
            Dim events As New List(Of String)
            AddHandler btn.MouseDown, Sub() events.Add("down")
            AddHandler btn.Click, Sub() events.Add("click")
            AddHandler btn.MouseUp, Sub() events.Add("up")
            Raise(btn, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Raise(btn, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
            Assert.Empty(events)
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
            Raise(btn, "OnMouseDown", LeftPress)
            ' Click is raised on the left press itself, before MouseUp. The right-button presses
            ' above raised no events at all.
            Assert.Equal(New String() {"down", "click"}, events)
            AssertColor(PressedColor, FaceAt(btn, 5, 10))
            Raise(btn, "OnMouseUp", LeftPress)
            Assert.Equal(New String() {"down", "click", "up"}, events)
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
        End Using
    End Sub

    <Fact>
    Public Sub EventHandlerRunsOnceOnAClickOfTheFace()
        Using btn As New AnimationButton
            Dim clicks As Integer
            Dim handler As EventHandler = Sub() clicks += 1
            btn.EventHandler = handler
            ' Assigning the same handler twice still calls it only once, and assigning Nothing
            ' leaves no handler to call.
            btn.EventHandler = handler
            Raise(btn, "OnClick", EventArgs.Empty)
            Assert.Equal(1, clicks)
            btn.EventHandler = Nothing
            Raise(btn, "OnClick", EventArgs.Empty)
            Assert.Equal(1, clicks)
        End Using
    End Sub

    <Fact>
    Public Sub HoldOnClicksKeepsPressedFaceUntilTheNextPress()
        Using btn As New AnimationButton With {.HoldOnClicks = True}
            Raise(btn, "OnMouseDown", LeftPress)
            Raise(btn, "OnMouseUp", LeftPress)
            Raise(btn, "OnMouseEnter", EventArgs.Empty)
            TickUntilStopped(btn)
            ' With HoldOnClicks, the pressed face outlasts both the release and a finished hover
            ' fade. Only the next full press and release brings back the idle face.
            AssertColor(PressedColor, FaceAt(btn, 5, 10))
            Raise(btn, "OnMouseDown", LeftPress)
            Raise(btn, "OnMouseUp", LeftPress)
            AssertColor(IdleColor, FaceAt(btn, 5, 10))
        End Using
    End Sub

    <Fact>
    Public Sub ToolTipStringIsTheTipOfTheFace()
        Using btn As New AnimationButton With {.ToolTipString = "Saves the note"}
            Assert.Equal("Saves the note", btn.tooltip.GetToolTip(btn.pb))
        End Using
    End Sub

    <Fact>
    Public Sub OwnFacesShowAtTheNextPaint()
        Using btn As New AnimationButton, face As New Bitmap(10, 10), focus As New Bitmap(20, 20)
            Using g As Graphics = Graphics.FromImage(face)
                g.Clear(Color.Green)
            End Using
            Using g As Graphics = Graphics.FromImage(focus)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 10, 0, 10, 20)
            End Using
            btn.Idle = face
            btn.Enabled = False
            ' Toggling Enabled repaints the face, so the new idle bitmap shows without any mouse
            ' input.
            btn.Enabled = True
            AssertColor(Color.Green, FaceAt(btn, 5, 10))
            ' An overlay of another size is scaled whole over the face, as the base image is.
            btn.HasFocus = focus
            Raise(btn, "OnMouseEnter", EventArgs.Empty)
            TickUntilStopped(btn)
            ' The focus bitmap is red on its left half and blue on its right half. A point 5
            ' pixels in from the face's right edge lands in the blue half only when the whole
            ' bitmap is stretched across the face.
            AssertColor(Color.Blue, FaceAt(btn, btn.Width - 5, 10))
        End Using
    End Sub

End Class
