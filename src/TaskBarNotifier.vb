''' <summary>
''' Single-style call popup: a skinned window that rises from the bottom-right corner of the
''' working area, stays for a while and sinks away again. Its handle is created with the object,
''' so other threads can reach it through Invoke.
''' </summary>
Public Class TaskBarNotifier
    Inherits Form

    Public Property HeaderRectangle As Rectangle
    Public Property TitleRectangle As Rectangle
    Public Property TextRectangle As Rectangle
    Public Property TimeRectangle As Rectangle
    Public Property NormalTitleColor As Color = Color.Black
    ''' <summary>
    ''' When this is true, OnPaint draws a focus rectangle around TextRectangle while the mouse is
    ''' over the window.
    ''' </summary>
    Public Property DrawTextFocusRect As Boolean
    ''' <summary>
    ''' When this is true, the stay phase restarts its clock on every tick while the mouse is over
    ''' the window, so the popup does not sink until the mouse leaves.
    ''' </summary>
    Public Property KeepVisibleOnMouseOver As Boolean

    Private Background As Bitmap
    Private TitleText As String
    Private ContentText As String
    Private TimeText As String
    Private Picture As Image
    Private WithEvents AnimTimer As New Timer With {.Interval = 10}
    Private Phase As Integer                ' 0:非表示、1:上昇中、2:表示中、3:下降中
    Private PhaseStart As DateTime
    Private ShowTime, StayTime, HideTime As Integer

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
        CreateHandle()
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The window takes the bitmap's size; pixels of transparencyColor are left out of its region.
    ''' </summary>
    Public Sub SetBackgroundBitmap(ByVal image As Image, ByVal transparencyColor As Color)
        ' New Bitmap(image) makes a separate bitmap. The pixel scan below and later painting use
        ' this copy, not the caller's image.
        Background = New Bitmap(image)
        Size = Background.Size
        Dim gp As New Drawing2D.GraphicsPath
        ' The region is built row by row. Each run of opaque pixels becomes a rectangle 1 pixel
        ' high.
        For y As Integer = 0 To Background.Height - 1
            Dim runStart As Integer = -1
            ' The loop runs one column past the right edge, where opaque is forced false. That
            ' closes a run that reaches the edge. For example, at width 4 with columns 2 and 3
            ' opaque, x = 4 adds the rectangle (2, y, 2, 1).
            For x As Integer = 0 To Background.Width
                ' Full ARGB values are compared, so a pixel with the same RGB but a different
                ' alpha counts as opaque.
                Dim opaque As Boolean = x < Background.Width AndAlso Background.GetPixel(x, y).ToArgb() <> transparencyColor.ToArgb()
                If opaque AndAlso runStart < 0 Then
                    runStart = x
                ElseIf Not opaque AndAlso runStart >= 0 Then
                    gp.AddRectangle(New Rectangle(runStart, y, x - runStart, 1))
                    runStart = -1
                End If
            Next
        Next
        Region = New Region(gp)
    End Sub

    ''' <summary>
    ''' Times in milliseconds. A call while the window is up replaces what it shows and starts the
    ''' stay time again.
    ''' </summary>
    Public Overloads Sub Show(ByVal title As String, ByVal content As String, ByVal timeToShow As Integer,
                              ByVal timeToStay As Integer, ByVal timeToHide As Integer, ByVal image As Image)
        TitleText = title
        ContentText = content
        TimeText = DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")
        Picture = image
        ShowTime = timeToShow
        StayTime = timeToStay
        HideTime = timeToHide
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Phase 0 means hidden, so the window starts again just below the working area and rises.
        If Phase = 0 Then
            Location = New Point(area.Right - Width, area.Bottom)
            Phase = 1
            MyBase.Show()
        Else
            ' A window that is already up, even mid-rise or mid-sink, snaps to its fully raised
            ' position. Its stay time starts over.
            Top = area.Bottom - Height
            Phase = 2
        End If
        PhaseStart = DateTime.Now
        AnimTimer.Start()
        Invalidate()
    End Sub

    Private Sub AnimTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles AnimTimer.Tick
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim elapsed As Double = (DateTime.Now - PhaseStart).TotalMilliseconds
        Select Case Phase
            Case 1
                Dim part As Double = Math.Min(1.0, elapsed / Math.Max(1, ShowTime))
                ' For example, with Height 120 and ShowTime 500, 250 ms in gives part 0.5, so the
                ' top becomes bottom - 60.
                Top = area.Bottom - CInt(Height * part)
                If part >= 1.0 Then
                    Phase = 2
                    PhaseStart = DateTime.Now
                End If
            Case 2
                ' Bounds and MousePosition are both in screen coordinates for this top-level
                ' window.
                If KeepVisibleOnMouseOver AndAlso Bounds.Contains(Control.MousePosition) Then
                    PhaseStart = DateTime.Now
                ElseIf elapsed >= StayTime Then
                    Phase = 3
                    PhaseStart = DateTime.Now
                End If
            Case 3
                Dim part As Double = Math.Min(1.0, elapsed / Math.Max(1, HideTime))
                ' Sinking mirrors the rise: part 1 puts the top at area.Bottom, just out of the
                ' working area.
                Top = area.Bottom - Height + CInt(Height * part)
                If part >= 1.0 Then
                    ' Resetting to 0 makes the next Show start a fresh rise instead of only
                    ' refreshing the stay.
                    Phase = 0
                    AnimTimer.Stop()
                    Hide()
                End If
        End Select
    End Sub

    ' The focus rectangle follows the mouse.
    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        ' The repaint lets OnPaint add or remove the focus rectangle as the mouse enters or
        ' leaves.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        If Background IsNot Nothing Then
            g.DrawImage(Background, 0, 0, Background.Width, Background.Height)
        End If
        If Picture IsNot Nothing Then
            g.DrawImage(Picture, HeaderRectangle.X, HeaderRectangle.Y, Picture.Width, Picture.Height)
        End If
        Dim center As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
        ' The fonts and brush are created and disposed on every paint. Only the title colour comes
        ' from a property.
        Using titleFont As New Font("MS P ゴシック", 10, FontStyle.Bold), textFont As New Font("MS P ゴシック", 14, FontStyle.Bold),
              timeFont As New Font("MS P ゴシック", 9), titleBrush As New SolidBrush(NormalTitleColor)
            g.DrawString(TitleText, titleFont, titleBrush, TitleRectangle)
            g.DrawString(ContentText, textFont, Brushes.Black, TextRectangle, center)
            g.DrawString(TimeText, timeFont, Brushes.DimGray, TimeRectangle, center)
        End Using
        If DrawTextFocusRect AndAlso Bounds.Contains(Control.MousePosition) Then
            ControlPaint.DrawFocusRectangle(g, TextRectangle)
        End If
    End Sub
End Class
