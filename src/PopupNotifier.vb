Imports System.ComponentModel

''' <summary>
''' Stacked-style call popup. Every Popup call opens a window of its own at the bottom-right of the
''' working area, above any of its windows still showing, and closes it after the display time.
''' The window lives on the calling thread, whose message loop drives its timer.
''' </summary>
Public Class PopupNotifier
    Inherits Component

    ''' <summary>
    ''' This is the length of both the fade or slide in and the fade or slide out. AnimTimer_Tick
    ''' divides by it with a floor of 1, so 0 makes each of those changes happen on the first tick.
    ''' </summary>
    Public Property AnimationDuration As Integer = 1000     ' ms
    ''' <summary>
    ''' This is copied into each window's timer when the window is constructed, with a minimum of 1
    ''' ms. Changing it later does not affect windows already open.
    ''' </summary>
    Public Property AnimationInterval As Integer = 10       ' ms
    Public Property BodyColor As Color = SystemColors.Control
    Public Property HeaderColor As Color = Color.SteelBlue
    Public Property HeaderFont As Font = SystemFonts.DefaultFont
    Public Property HeaderHeight As Integer = 20
    Public Property HeaderPadding As Padding
    Public Property HeaderText As String = ""
    Public Property ImagePadding As Padding
    ''' <summary>
    ''' True slides each window up from the bottom edge of the working area to its slot. False
    ''' places it at its slot at once and fades its Opacity instead.
    ''' </summary>
    Public Property Scroll As Boolean
    Public Property TitleColor As Color = Color.Black
    Public Property TitleFont As Font = SystemFonts.DefaultFont
    Public Property TitlePadding As Padding
    Public Property Delay As Integer = 3000                 ' ms
    Public Property ContentFont As Font = SystemFonts.DefaultFont
    Public Property ContentPadding As Padding
    ''' <summary>
    ''' This is divided by 10 with integer division and subtracted from each RGB channel of
    ''' BodyColor to give the lower end of the body gradient. For example, 100 darkens each channel
    ''' by 10, and no channel goes below 0.
    ''' </summary>
    Public Property GradientPower As Integer
    Public Property TimeFont As Font = SystemFonts.DefaultFont
    Public Property Image As Image

    ''' <summary>
    ''' This list is shared by every notifier instance, so windows from different notifiers stack in
    ''' one column. Each access is under SyncLock because Popup and WindowClosed may run on
    ''' different threads.
    ''' </summary>
    Private Shared ReadOnly Windows As New List(Of PopupWindow)

    ''' <summary>
    ''' displayTime is in seconds. image may be Nothing, then Image is shown.
    ''' </summary>
    Public Sub Popup(ByVal title As String, ByVal content As String, ByVal displayTime As Integer, ByVal image As Image)
        ' The displayTime argument is in seconds, so 5 gives a stay of 5000 ms. An image passed in
        ' takes precedence over the notifier's Image property, which is used only when the
        ' argument is Nothing.
        Dim win As New PopupWindow(Me, title, content, If(image, Me.Image), displayTime * 1000)
        SyncLock Windows
            ' This takes the lowest slot that no listed window holds, so a gap left by a closed
            ' window is filled first. For example, with slots 0 and 2 in use, the new window gets
            ' slot 1.
            Dim slot As Integer = 0
            Do While Windows.Exists(Function(w) w.Slot = slot)
                slot += 1
            Loop
            win.Slot = slot
            Windows.Add(win)
        End SyncLock
        ' This runs outside the lock. Its Show and timer start belong to the calling thread.
        win.Open()
    End Sub

    ''' <summary>
    ''' A window calls this at the end of its hide phase, which frees its slot for the next Popup.
    ''' </summary>
    Private Shared Sub WindowClosed(ByVal win As PopupWindow)
        SyncLock Windows
            Windows.Remove(win)
        End SyncLock
    End Sub

    Private Class PopupWindow
        Inherits Form

        ''' <summary>
        ''' This is the stack position counted upward from the bottom of the working area. It is set
        ''' under the lock before Open turns it into FinalTop.
        ''' </summary>
        Public Slot As Integer
        Private ReadOnly Notifier As PopupNotifier
        Private ReadOnly TitleText, ContentText, TimeText As String
        Private ReadOnly Picture As Image
        Private ReadOnly StayTime As Integer
        Private WithEvents AnimTimer As New Timer
        ''' <summary>
        ''' Phase only moves forward through NextPhase. The end of phase 3 disposes the window
        ''' rather than returning it to phase 1.
        ''' </summary>
        Private Phase As Integer                ' 1:表示中、2:待機中、3:消去中
        Private PhaseStart As DateTime
        ''' <summary>
        ''' This is the resting top edge for this window's slot. The scroll animation moves toward
        ''' it and away from it.
        ''' </summary>
        Private FinalTop As Integer

        Public Sub New(ByVal notifier As PopupNotifier, ByVal title As String, ByVal content As String, ByVal image As Image, ByVal stayTime As Integer)
            Me.Notifier = notifier
            TitleText = title
            ContentText = content
            ' The time is captured at construction, so it shows when the call arrived, not when
            ' the window was painted.
            TimeText = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
            Picture = image
            Me.StayTime = stayTime
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            Size = New Size(300, 110)
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
            AnimTimer.Interval = Math.Max(1, notifier.AnimationInterval)
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub Open()
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            ' Each slot takes the window height plus a 2-pixel gap. For example, at height 110,
            ' slot 1 on a working area ending at 1040 rests at 1040 - 2 * 112 = 816.
            FinalTop = area.Bottom - (Slot + 1) * (Height + 2)
            Location = New Point(area.Right - Width, If(Notifier.Scroll, area.Bottom, FinalTop))
            ' In fade mode the window starts invisible at its final place. In scroll mode it
            ' starts fully opaque, just below the working area.
            If Not Notifier.Scroll Then Opacity = 0
            Phase = 1
            PhaseStart = DateTime.Now
            Show()
            AnimTimer.Start()
        End Sub

        Private Sub AnimTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AnimTimer.Tick
            ' Progress is measured from PhaseStart by the clock, not by counting ticks, so late or
            ' skipped ticks do not stretch a phase.
            Dim elapsed As Double = (DateTime.Now - PhaseStart).TotalMilliseconds
            ' For example, 400 ms into a 1000 ms animation gives 0.4. The clamp to 1 makes the
            ' last tick land exactly on the end state.
            Dim part As Double = Math.Min(1.0, elapsed / Math.Max(1, Notifier.AnimationDuration))
            Select Case Phase
                Case 1
                    Animate(part)
                    If part >= 1.0 Then NextPhase()
                Case 2
                    ' The stay phase compares raw elapsed time with StayTime, so its length does
                    ' not depend on AnimationDuration.
                    If elapsed >= StayTime Then NextPhase()
                Case 3
                    Animate(1.0 - part)
                    If part >= 1.0 Then
                        AnimTimer.Stop()
                        ' The window is removed from the shared list before disposal, so its slot
                        ' is free for the next Popup.
                        PopupNotifier.WindowClosed(Me)
                        Dispose()          ' Close would be refused under Mono while a modal window is active
                    End If
            End Select
        End Sub

        Private Sub NextPhase()
            Phase += 1
            PhaseStart = DateTime.Now
        End Sub

        ''' <summary>
        ''' shown: 0 hidden to 1 fully shown, by sliding up from the bottom or by fading.
        ''' </summary>
        Private Sub Animate(ByVal shown As Double)
            If Notifier.Scroll Then
                Dim bottom As Integer = Screen.PrimaryScreen.WorkingArea.Bottom
                ' For example, with bottom 1040, FinalTop 930 and shown 0.5, the top becomes 1040
                ' - 55 = 985. At 0 the window sits just below the working area.
                Top = bottom - CInt((bottom - FinalTop) * shown)
            Else
                Opacity = shown
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim g As Graphics = e.Graphics
            Dim o As PopupNotifier = Notifier
            Dim header As New Rectangle(0, 0, Width, o.HeaderHeight)
            Dim body As New Rectangle(0, o.HeaderHeight, Width, Height - o.HeaderHeight)
            Dim shade As Integer = o.GradientPower \ 10
            Dim dark As Color = Color.FromArgb(Math.Max(0, o.BodyColor.R - shade), Math.Max(0, o.BodyColor.G - shade), Math.Max(0, o.BodyColor.B - shade))
            Using headerBrush As New SolidBrush(o.HeaderColor),
                  bodyBrush As New Drawing2D.LinearGradientBrush(body, o.BodyColor, dark, Drawing2D.LinearGradientMode.Vertical),
                  titleBrush As New SolidBrush(o.TitleColor)
                g.FillRectangle(headerBrush, header)
                g.FillRectangle(bodyBrush, body)
                ' Header text is always white. It is nudged 3 pixels below the header padding.
                g.DrawString(o.HeaderText, o.HeaderFont, Brushes.White, o.HeaderPadding.Left, o.HeaderPadding.Top + 3)
                Dim x As Integer = 10
                If Picture IsNot Nothing Then
                    g.DrawImage(Picture, o.ImagePadding.Left, o.HeaderHeight + o.ImagePadding.Top, Picture.Width, Picture.Height)
                    ' When an image is drawn, the title and content start 10 pixels right of the
                    ' image's padded width instead of at x = 10.
                    x = o.ImagePadding.Left + Picture.Width + o.ImagePadding.Right + 10
                End If
                Dim y As Single = o.HeaderHeight + o.TitlePadding.Top
                g.DrawString(TitleText, o.TitleFont, titleBrush, x + o.TitlePadding.Left, y)
                ' The content starts below the measured title height plus ContentPadding.Top, less
                ' 10 pixels.
                y += g.MeasureString(TitleText, o.TitleFont).Height + o.ContentPadding.Top - 10
                g.DrawString(ContentText, o.ContentFont, Brushes.Black, x + o.ContentPadding.Left, y)
                Dim timeSize As SizeF = g.MeasureString(TimeText, o.TimeFont)
                ' The timestamp is right- and bottom-aligned by its own measured size, with 6 and
                ' 4 pixels of margin.
                g.DrawString(TimeText, o.TimeFont, Brushes.DimGray, Width - timeSize.Width - 6, Height - timeSize.Height - 4)
                g.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
            End Using
        End Sub
    End Class
End Class
