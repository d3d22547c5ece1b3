''' <summary>
''' Help balloon: a borderless speech balloon with a short help text on the main window. It does
''' not take the focus, and its tail points at the control given to SetBalloonPosition.
''' </summary>
Public Class BalloonHelp
    Inherits Form

    Private Const HelpText As String =
        "【使い方】" & vbCrLf &
        "1. 着信音・ﾎﾟｯﾌﾟｱｯﾌﾟ･ｳｲﾝﾄﾞｳの表示・表示時間を設定して下さい。" & vbCrLf &
        "2.「受信開始」で電話番号の受信を開始します。" & vbCrLf &
        "3.「接続設定」で通信接続情報を確認出来ます。" & vbCrLf &
        "4.「CTIシミュレーション」で着信動作のテストが行えます。"
    Private Const TailSize As Integer = 12
    Private Body As Rectangle
    Private Outline As Drawing2D.GraphicsPath

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        BackColor = SystemColors.Info
        Font = New Font("MS P ゴシック", 9)
        ' Sized to the whole help text, with room for the margin, the outline and the tail.
        ' Measured on a bitmap: CreateGraphics would make the window here, before it is placed.
        Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp)
            Dim needed As Size = Drawing.Size.Ceiling(g.MeasureString(HelpText, Font))
            Size = New Size(needed.Width + 14, needed.Height + 14 + TailSize)
        End Using
    End Sub

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Puts the balloon below the control, or above it where there is no room below, kept inside
    ''' the working area, with the tail pointing at the control's centre.
    ''' </summary>
    Public Sub SetBalloonPosition(ByVal form As Form, ByVal control As Control)
        Dim area As Rectangle = Screen.FromControl(form).WorkingArea
        Dim target As Rectangle = control.RectangleToScreen(control.ClientRectangle)
        Dim tipX As Integer = target.X + target.Width \ 2
        Dim below As Boolean = target.Bottom + Height <= area.Bottom
        Dim x As Integer = Math.Max(area.Left, Math.Min(tipX - Width \ 2, area.Right - Width))
        Location = New Point(x, If(below, target.Bottom, target.Top - Height))
        Dim tail As Integer = Math.Max(TailSize, Math.Min(tipX - x, Width - 2 * TailSize))
        Body = New Rectangle(0, If(below, TailSize, 0), Width - 1, Height - TailSize - 1)
        Outline = New Drawing2D.GraphicsPath
        Outline.AddRectangle(Body)
        If below Then
            Outline.AddPolygon({New Point(tail - TailSize \ 2, TailSize), New Point(tail, 0), New Point(tail + TailSize \ 2, TailSize)})
        Else
            Outline.AddPolygon({New Point(tail - TailSize \ 2, Body.Bottom), New Point(tail, Height - 1), New Point(tail + TailSize \ 2, Body.Bottom)})
        End If
        Region = New Region(Outline)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.DrawRectangle(Pens.Gray, Body)
        Dim textArea As Rectangle = Body
        textArea.Inflate(-6, -6)
        e.Graphics.DrawString(HelpText, Font, Brushes.Black, textArea)
    End Sub
End Class
