' Draws a button whose face is a bitmap composed in code and placed on pb instead of the native
' look. One of four images (idle, pressed, focus, disabled) is stretched to the control's size,
' the focus image can be blended over it at a variable opacity, and the text is drawn centred on
' top. Mouse and focus events on pb set curstate and the fade direction, then start a 50 ms timer.
' Each tick moves _alpha between 0 and 100 and repaints, and PaintButton stops the timer when a
' fade reaches its end or when a face with no overlay is drawn.
<System.ComponentModel.Designer(GetType(AnimationDesigner))> _
<System.ComponentModel.ToolboxItem(False)> _
Partial Friend Class AnimationButton
    Inherits Button

    Friend Sub New()
        InitializeComponent()
        ' Opaque and UserPaint make the control draw its own surface. SupportsTransparentBackColor
        ' must be on before the BackColor line below, because WinForms rejects a transparent
        ' BackColor on a control without that style.
        Me.SetStyle(Windows.Forms.ControlStyles.Opaque, True)
        Me.SetStyle(Windows.Forms.ControlStyles.DoubleBuffer, True)
        Me.SetStyle(Windows.Forms.ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(Windows.Forms.ControlStyles.UserPaint, True)
        Me.SetStyle(Windows.Forms.ControlStyles.SupportsTransparentBackColor, True)
        ' 50 ms gives 20 ticks per second, and each tick moves _alpha by Step, or by a third of it
        ' when fading out.
        timer.Interval = 50
        MyBase.BackColor = Color.Transparent
        MyBase.FlatStyle = Windows.Forms.FlatStyle.System
        If Not DesignMode Then
            Idle = Helper.GetImage("Btn.Idle")
            Pressed = Helper.GetImage("Btn.Pressed")
            HasFocus = Helper.GetImage("Btn.Focus")
            Disabled = Helper.GetImage("Btn.Disabled")
        End If
        ' Flipping Enabled twice leaves it at its starting value but raises EnabledChanged each
        ' time, so the state and face go through the same handler as a later change.
        Enabled = Not Enabled
        Enabled = Not Enabled
        ' Set after the toggles, so the first face is the idle image even when the control starts
        ' disabled.
        curstate = State.IDLE
        pb.Size = Size
        PaintButton()
    End Sub

    ''' <summary>
    ''' Overlay opacity as a percentage from 0 to 100; PaintButton divides it by 100 for the colour
    ''' matrix.
    ''' </summary>
    Private _alpha As Integer = 0
    Private fadeIn As Boolean = True
    Private imgIdle As Image
    Private curstate As State = State.IDLE
    Private imgPressed As Image
    Private imgDisabled As Image
    Private imgOver As Image
    Friend WithEvents timer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Toggled only when HoldOnClicks is True; while it is set, mouse enter, mouse up and ticks
    ''' leave curstate alone, so the pressed face stays.
    ''' </summary>
    Private isHeldDown As Boolean = False
    ''' <summary>
    ''' Mirrors pauseon0 at the other end: OnTick stops the timer at 100, and PaintButton stops it
    ''' at 0, clears the flag and paints once more.
    ''' </summary>
    Private pauseon1 As Boolean = False
    ''' <summary>
    ''' Checked in two places: OnTick stops the timer when a fade-out reaches 0, and PaintButton
    ''' stops it, clearing the flag, when a fade-in is drawn at 100.
    ''' </summary>
    Private pauseon0 As Boolean = False
    Private _toolTipString As String = Nothing
    Private _step As Integer = 25
    Private eh As EventHandler
    Private holdonclick As Boolean = False

    <System.ComponentModel.DefaultValueAttribute(GetType(EventHandler), Nothing)> _
    Friend Property EventHandler() As EventHandler
        Get
            Return eh
        End Get
        Set(ByVal value As EventHandler)
            ' Removing the previous delegate first means that a new one, or Nothing, replaces it,
            ' and that assigning the same delegate again does not attach it to pb.Click twice.
            RemoveHandler pb.Click, eh
            eh = value
            AddHandler pb.Click, eh
        End Set
    End Property

    ''' <summary>
    ''' Added to _alpha on each fade-in tick with no range check; with the default 25, a fade-in
    ''' from 0 goes 25, 50, 75, 100, which is 4 ticks or about 200 ms.
    ''' </summary>
    Friend Property [Step]() As Integer
        Get
            Return _step
        End Get
        Set(ByVal value As Integer)
            _step = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a left press latches the button in its pressed face and the next left press
    ''' releases it.
    ''' </summary>
    Friend Property HoldOnClicks() As Boolean
        Get
            Return holdonclick
        End Get
        Set(ByVal value As Boolean)
            holdonclick = value
        End Set
    End Property

    ''' <summary>
    ''' ENABLED draws the idle image over the disabled one at _alpha, and FOCUS draws the focus
    ''' image over the idle or disabled one; the other states draw a single image with no fade.
    ''' </summary>
    Private Enum State
        DISABLED = 0
        ENABLED = -1
        PRESSED = 1
        IDLE = 2
        FOCUS = 3
    End Enum

    ''' <summary>
    ''' The default value lets the designer skip serialising a Transparent BackColor and reset the
    ''' property to it.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(GetType(Color), "System.Drawing.Color.Transparent")> _
    Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            MyBase.BackColor = value
        End Set
    End Property

    Private Sub MyBase_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged
        Try
            If Enabled Then
                curstate = State.IDLE
            Else
                curstate = State.DISABLED
            End If
            PaintButton()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub pb_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles pb.Enter, pb.MouseEnter
        Try
            ' A held button keeps its pressed face, but the fade below still restarts from 0.
            If Not isHeldDown Then
                curstate = State.FOCUS
                PaintButton()
            End If
            _alpha = 0
            fadeIn = True
            ' Lets PaintButton stop the timer once the fade-in has been drawn at 100.
            pauseon0 = True
            ResumeAnimation(True)
            MyBase.OnMouseEnter(e)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub pb_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pb.MouseDown
        Try
            If e.Button <> Windows.Forms.MouseButtons.Left Then Return
            curstate = State.PRESSED
            PaintButton()
            ' With HoldOnClicks the first press latches isHeldDown and the next clears it; the
            ' pressed face is painted on both.
            If HoldOnClicks Then isHeldDown = Not isHeldDown
            MyBase.OnMouseDown(e)
            ' Click is raised here on the press, with Nothing as its arguments, rather than on
            ' release.
            Me.OnClick(Nothing)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Sub pb_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pb.Leave, pb.MouseLeave
        Try
            ' Starting from 100 means a leave always fades the whole overlay out, whatever opacity
            ' the fade-in had reached.
            _alpha = 100
            fadeIn = False
            ' Lets OnTick stop the timer once _alpha reaches 0.
            pauseon0 = True
            ResumeAnimation(True)
            MyBase.OnMouseLeave(e)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub pb_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pb.MouseUp
        Try
            If e.Button <> Windows.Forms.MouseButtons.Left Then Return
            ' Without a latch, release returns to the focus face at the current _alpha; a latched
            ' button stays pressed.
            If Not isHeldDown Then
                curstate = State.FOCUS
                PaintButton()
            End If
            MyBase.OnMouseUp(e)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub MyBase_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        Try
            ' Paints the idle face, then the EnabledChanged handler repaints it as idle or
            ' disabled to match Enabled.
            curstate = State.IDLE
            PaintButton()
            MyBase_EnabledChanged(sender, e)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(pe)
    End Sub

    Friend Sub OnTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Tick
        Try
            If fadeIn Then
                _alpha += Me.Step
                ' Clamping keeps the colour-matrix alpha at or below 1 and lets the checks for 100
                ' match exactly.
                If _alpha >= 100 Then _alpha = 100

                If pauseon1 AndAlso _alpha >= 100 Then
                    ResumeAnimation(False)
                End If
            Else

                ' Fade-out runs at a third of Step: from 100 with Step 25 it goes 92, 84, … 4, 0,
                ' which is 13 ticks. It falls by at least 1, so a Step of 1 still reaches 0.
                _alpha = CInt(_alpha - Math.Max(1, Me.Step / 3.0F))
                If _alpha <= 0 Then _alpha = 0

                If pauseon0 AndAlso _alpha <= 0 Then
                    ResumeAnimation(False)
                End If
            End If
            ' Every tick redraws the focus face, unless the button is held down; the pressed face
            ' then stays, and painting it stops the timer.
            If Not isHeldDown Then curstate = State.FOCUS
            PaintButton()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub PaintButton()
        Try
            Dim img1 As Image = Nothing
            Dim img2 As Image = Nothing
            Select Case curstate
                Case State.ENABLED
                    img1 = Disabled
                    img2 = Idle
                    pauseon0 = True
                Case State.DISABLED
                    img1 = Disabled
                Case State.PRESSED
                    img1 = Pressed
                Case State.IDLE
                    img1 = Idle
                Case State.FOCUS
                    If Enabled Then
                        img1 = Idle
                    Else
                        img1 = Disabled
                    End If
                    img2 = HasFocus
            End Select
            ' A state whose base image is Nothing leaves the current image on pb in place.
            If Not img1 Is Nothing Then
                ' Each repaint creates a new bitmap, so the old one is disposed here. It is
                ' disposed only after the new one is assigned, so pb never holds a disposed image.
                Dim old As Image = pb.Image
                pb.Image = PaintButton(img1, img2)
                If Not old Is Nothing Then old.Dispose()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Function PaintButton(ByVal img As Image, ByVal overlay As Image) As Image
        Dim b As Bitmap
        Dim g As Graphics = Nothing
        Try
            ' The bitmap takes the control's current Width and Height, and img is stretched to
            ' fill it.
            b = New Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            g = Graphics.FromImage(b)
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            g.DrawImage(img, 0, 0, Width, Height)

            ' With no overlay there is nothing to fade, so the timer stops and the next fade
            ' starts upwards from 0.
            If IsNothing(overlay) Then
                ResumeAnimation(False)
                _alpha = 0
                fadeIn = True
            Else
                Dim ia As New Imaging.ImageAttributes()
                ' Identity matrix except for the alpha scale: with _alpha 40, every overlay pixel
                ' is drawn at 40% of its own opacity.
                ia.SetColorMatrix(New System.Drawing.Imaging.ColorMatrix(New Single()() {New Single() {1, 0, 0, 0, 0}, New Single() {0, 1, 0, 0, 0}, New Single() {0, 0, 1, 0, 0}, New Single() {0, 0, 0, CSng(_alpha / 100), 0}, New Single() {0, 0, 0, 0, 1}}))
                Dim rc As New Rectangle(0, 0, Width, Height)
                g.DrawImage(overlay, rc, 0, 0, overlay.Width, overlay.Height, GraphicsUnit.Pixel, ia)
                ia.Dispose()
                ' _alpha / 100 >= 1 holds only at 100, because OnTick clamps it there.
                If pauseon0 AndAlso _alpha / 100 >= 1 Then
                    pauseon0 = False
                    ResumeAnimation(False)
                End If

                If pauseon1 AndAlso _alpha / 100 <= 0 Then
                    pauseon1 = False
                    ResumeAnimation(False)
                    ' Repaints once more from the current curstate after the flag is cleared.
                    PaintButton()
                End If
            End If
            Dim span As SizeF = g.MeasureString(Text, Font)
            ' For example, Width 127 and a text 60.4 wide give (127 - 60.4) / 2 = 33.3, so x = 33.
            ' Vertical centring uses the font's line height, e.g. (29 - 15) / 2 = 7.
            Dim center As Integer = CInt(Math.Round((Width - span.Width) / 2))
            Dim vcenter As Integer = CInt((Height - Font.Height) / 2.0F)
            Using brush As New SolidBrush(ForeColor)
                g.DrawString(Text, Font, brush, center, vcenter)
            End Using
        Catch
            ' On any drawing failure Nothing is returned, and the caller then sets pb.Image to
            ' Nothing.
            Return Nothing
        Finally
            ' g is disposed on every path, while b goes to the caller, which places it on pb.
            If Not g Is Nothing Then g.Dispose()
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Starts or stops the animation timer; passing True while it already runs leaves it running.
    ''' </summary>
    Friend Sub ResumeAnimation(ByVal should As Boolean)
        Try
            timer.Enabled = should
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Shadows the base Size only to give the designer a default of 127 x 29; reads and writes go
    ''' straight to the base.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(GetType(System.Drawing.Size), "127, 29")> _
    Friend Shadows Property Size() As System.Drawing.Size
        Get
            Return MyBase.Size
        End Get
        Set(ByVal value As System.Drawing.Size)
            MyBase.Size = value
        End Set
    End Property

    ''' <summary>
    ''' Setting an image only invalidates the control; pb shows it at the next PaintButton call,
    ''' such as a state change or a tick.
    ''' </summary>
    <System.ComponentModel.DefaultValueAttribute(GetType(System.Drawing.Image), Nothing)> _
    Friend Property Disabled() As Image
        Get
            Return imgDisabled
        End Get
        Set(ByVal value As Image)
            imgDisabled = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(GetType(Windows.Forms.FlatStyle), "System.Windows.Forms.FlatStyle.System")> _
    Friend Shadows Property FlatStyle() As FlatStyle
        Get
            Return MyBase.FlatStyle
        End Get
        Set(ByVal value As FlatStyle)
            ' The value is ignored, so FlatStyle stays System.
            MyBase.FlatStyle = Windows.Forms.FlatStyle.System
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(GetType(System.Drawing.Image), Nothing)> _
    Friend Property HasFocus() As Image
        Get
            Return imgOver
        End Get
        Set(ByVal value As Image)
            imgOver = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(GetType(System.Drawing.Image), Nothing)> _
    Friend Property Idle() As Image
        Get
            Return imgIdle
        End Get
        Set(ByVal value As Image)
            imgIdle = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(GetType(System.Drawing.Image), Nothing)> _
    Friend Property Pressed() As Image
        Get
            Return imgPressed
        End Get
        Set(ByVal value As Image)
            imgPressed = value
            Invalidate()
        End Set
    End Property

    <System.ComponentModel.DefaultValueAttribute(GetType(String), Nothing)> _
    Friend Property ToolTipString() As String
        Get
            Return _toolTipString
        End Get
        Set(ByVal value As String)
            _toolTipString = value
            ' The tip is attached to pb, not to the button itself.
            tooltip.SetToolTip(pb, _toolTipString)
        End Set
    End Property

End Class
