' Implements the main window of the agent: a borderless, owner-drawn form that paints its own
' title bar, close and minimize buttons and rounded top corners, and handles dragging, edge
' snapping and hover feedback. OnPaint recomputes the hit-test rectangles on every paint, and the
' mouse handlers depend on them. Startup loads settings from an ini file beside the executable, or
' gets them from the home gateway over HTTP. The settings are written back and copied into shared
' CTI_ variables before receiving starts. An hourly timer stops receiving, saves the switches and
' relaunches the executable with "Continue", so the new instance starts receiving at once.
Imports System.IO
Imports System.Threading
Imports System.Net
Imports System.Text

Public Class FrmMain

    Inherits System.Windows.Forms.Form
    'ウインドウ操作用フィールド
    Private isMouseDown As Boolean = False   'マウスが押されているか？
    Private windowMoving As Boolean = False  'ウインドウが移動中か？
    ''' <summary>
    ''' Nothing in this class assigns this flag, so OnPaint always fills the body area.
    ''' </summary>
    Private windowMaximized As Boolean = True    '（必要ならば）ウインドウが最大にされているかを表す
    Private onCloseIcon As Boolean = False  'マウスカーソルが閉じるアイコンの上にあるか？
    Private onMinimizeIcon As Boolean = False  'マウスカーソルが最小化アイコンの上にあるか？
    ''' <summary>
    ''' OnPaint rebuilds this bitmap from Me.Icon on every paint and disposes the previous one
    ''' first.
    ''' </summary>
    Private bmpIcon As Bitmap = Nothing 'アイコンのビットマップを格納する空間

    ''' <summary>
    ''' Holds screen coordinates from Control.MousePosition, not client coordinates, so drag deltas
    ''' stay correct while the form itself moves.
    ''' </summary>
    Private lastMousePosition As Point  'ウインドウが移動中、ドラッグ前のマウス座標を記憶する
    ''' <summary>
    ''' Has two roles: OnPaint first uses it as the layout box for the title text, then widens it to
    ''' the full form width so that it becomes the drag hit area.
    ''' </summary>
    Private rectTitleArea As Rectangle  'タイトル部分の矩形
    Private rectBody As Rectangle   '本体部分の矩形
    Private rectCloseIcon As Rectangle  '閉じるアイコンの矩形
    Private rectMinimizeIcon As Rectangle   '最小化のアイコンの矩形

    ''' <summary>
    ''' Set once the Disposed event fires, so that IsMousePointerInArea stops converting coordinates
    ''' on a disposed form.
    ''' </summary>
    Private isDisposing As Boolean = False  'コントロールが破棄中かを表す

    ''' <summary>
    ''' No code in this class changes it, so snapping is always active.
    ''' </summary>
    Private IsWindowSnappable As Boolean = True 'ウインドウのスナップ機能を使用するか（必要ならば）

    'タイトル文字列描画用フォント
    Private TitleFont As New Font("MS P ゴシック", 10, FontStyle.Bold)

    'iniファイルパスの指定
    Dim IniFilePath As String = Application.StartupPath & "\CTIAgent.ini"

    ''' <summary>
    ''' Hold the connection settings between FrmMain_Load, Auto_Get and Data_Save; Data_Save copies
    ''' them into the CTI_ variables.
    ''' </summary>
    Dim My_No_Text As String
    Dim My_Port_Text As String
    Dim Server_IP_Text As String
    Dim Server_Port_Text As String
    Dim SIP_UserID_Text As String
    Dim SIP_Password_Text As String
    Dim Ip_Tel_NO As String
    Dim UserName As String
    Dim Password As String

    ''' <summary>
    ''' The receiving thread started by Start_Phase; Finish_Phase aborts it and sets the field back
    ''' to Nothing.
    ''' </summary>
    Dim Thread_Wait As Thread
    Dim popupWindow As Popup

    'フォーム（クラスオブジェクト）の宣言
    Dim aForm As BalloonHelp = Nothing
    'バルーンヘルプのフォームを設定する
    Public Sub SetBalloonForm(ByVal aNewBalloon As BalloonHelp)
        ' Replaces the stored balloon form; HelpIcon_MouseEnter also overwrites this field with a
        ' new instance.
        aForm = aNewBalloon
    End Sub

    '初期処理
    Public Sub New()
        InitializeComponent()

        'コントロールのスタイル指定
        Application.EnableVisualStyles()
        ' UserPaint plus AllPaintingInWmPaint leaves all drawing to OnPaint, with no separate
        ' background erase.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.Selectable, True)
        Me.SetStyle(ControlStyles.StandardClick, True)
        Me.SetStyle(ControlStyles.StandardDoubleClick, True)
        ' Double buffering together with the off-screen bitmap in OnPaint keeps the custom frame
        ' from flickering.
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        ' Opaque means no background is painted; OnPaint must cover every pixel, which it does
        ' with the full-size pink fill.
        Me.SetStyle(ControlStyles.Opaque, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, False)
        Me.UpdateStyles()


        'ポップアップウィンドウオブジェクトの作成
        PopupNotifier1 = New PopupNotifier With {
            .AnimationDuration = 250, ' 表示/非表示アニメーション速度の設定
            .AnimationInterval = 1, ' 表示/非表示アニメーションのInterval設定
            .BodyColor = SystemColors.GradientActiveCaption, ' 本文の背景色を設定
            .HeaderColor = Color.SteelBlue, ' ヘッダーの色を設定
            .HeaderFont = New Font("MS P ゴシック", 10, FontStyle.Bold, GraphicsUnit.Point, 0), ' ヘッダー部のフォントを指定
            .HeaderHeight = 20, ' ヘッダーの高さを設定
            .HeaderPadding = New Padding(0), ' ヘッダー内のパディングを指定
            .HeaderText = " 着信電話番号", ' ヘッダーに表示するテキストを指定
            .ImagePadding = New Padding(10, 13, 0, 0), ' 画像表示時のパディング指定
            .Scroll = False, ' スクロールの有無を指定 False:無効 True:有効
            .TitleColor = Color.Black, ' タイトル部の色を設定 背景色が白でフォントがタイトルと同じ場合は設定してください
            .TitleFont = New Font("MS P ゴシック", 12, FontStyle.Bold, GraphicsUnit.Point, 0), ' タイトル部のフォントを指定
            .TitlePadding = New Padding(0, 2, 0, 0), ' タイトル部のパディングを指定
            .Delay = 10000 ' 表示時間を指定
            }
        ' These assignments run after the initializer, so the values that take effect are an
        ' AnimationDuration of 400 and Scroll set to True, not the values in the With block.
        PopupNotifier1.AnimationInterval = 1
        PopupNotifier1.AnimationDuration = 400
        PopupNotifier1.Scroll = True
        PopupNotifier1.ContentFont = New Font("MS P ゴシック", 14)
        PopupNotifier1.ContentPadding = New Padding(0, 17, 0, 0)
        PopupNotifier1.GradientPower = 300
        PopupNotifier1.TimeFont = New Font("MS P ゴシック", 11, FontStyle.Regular, GraphicsUnit.Point, 0)

        ' The icon shown in the notifier comes from the embedded project resource named _1.
        PopupNotifier1.Image = My.Resources._1
    End Sub

    'マウスカーソルがタイトル部上にあるかを返す
    Private ReadOnly Property MouseInTitleArea() As Boolean
        Get
            ' Returns False before the first paint, because the rectangle is still empty and
            ' Contains is false for every point.
            Return IsMousePointerInArea(Control.MousePosition, rectTitleArea)
        End Get
    End Property

    'マウスカーソルが閉じるアイコン上にあるかを返す
    Private ReadOnly Property MouseInCloseIconArea() As Boolean
        Get
            Return IsMousePointerInArea(Control.MousePosition, rectCloseIcon)
        End Get
    End Property
    'マウスカーソルが最小化アイコン上にあるかを返す
    Private ReadOnly Property MouseInMinimizeIconArea() As Boolean
        Get
            Return IsMousePointerInArea(Control.MousePosition, rectMinimizeIcon)
        End Get
    End Property

    'ウインドウを描画する
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Draws the whole window into a bitmap the size of the form and copies it to the screen at
        ' the end. Along the way it recomputes rectTitleArea, rectBody, rectCloseIcon and
        ' rectMinimizeIcon and rebuilds the window Region from the drawn pixels.
        Dim drawBrush As SolidBrush = Nothing
        Dim drawPen As Pen
        Dim lgBrush As System.Drawing.Drawing2D.LinearGradientBrush = Nothing

        'ビットマップのレイアウトを設定
        Dim bmp As New Bitmap(Me.Width, Me.Height)
        ' All drawing goes to the bitmap, so the region code later can read pixels back with
        ' GetPixel.
        Dim g As Graphics = Graphics.FromImage(bmp)

        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
        g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
        g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.High

        'ウインドウの背景を塗りつぶす
        drawBrush = New SolidBrush(Color.Pink)
        ' Pink is the background marker: pixels that stay pink in the corner squares are cut out
        ' of the window Region further down.
        g.FillRectangle(drawBrush, 0, 0, Me.Width, Me.Height)
        drawBrush.Dispose()
        drawBrush = Nothing


        '楕円を描く際に使用する外接矩形を指定（矩形の左上座標(x,y)と幅、高さ）
        Dim rectLeft As Rectangle = New Rectangle(0, 0, 20, 20)
        ' The right corner square starts at Width - 21; for a 300-pixel-wide form it covers x 279
        ' to 298, with the last column used by the right border.
        Dim rectRight As Rectangle = New Rectangle(Me.Width - 20 - 1, 0, 20, 20)
        Dim rectMiddle As Rectangle = New Rectangle(10, 0, Me.Width - 20, Me.Height)
        Dim rectMiddle2 As Rectangle = New Rectangle(0, 10, Me.Width, Me.Height)
        Dim rectTitleBar As Rectangle  '＝タイトルバー

        With g
            'タイトル文字列の大きさを取得する
            Dim titleSize As SizeF
            titleSize = .MeasureString(Me.Text, TitleFont)
            '上記より、タイトルバーの大きさを（タイトル文字の高さ＋6）計算する
            Dim rectTitleBarSize As Size
            rectTitleBarSize = New Size
            rectTitleBarSize.Width = Me.Width
            ' Title bar height is the measured text height rounded by Convert.ToInt32, plus 6; for
            ' a text height of 13.4 this gives 13 + 6 = 19 pixels.
            rectTitleBarSize.Height = Convert.ToInt32(titleSize.Height) + 6
            '本体部分の大きさ
            Dim rectBodySize As Size
            rectBodySize = New Size
            rectBodySize.Width = Me.Width
            ' The body takes the rest of the height, so rectBody starts directly under the title
            ' bar.
            rectBodySize.Height = Me.Height - rectTitleBarSize.Height


            'タイトルバーの大きさから、矩形位置を算出
            rectTitleBar = New Rectangle(0, 0, rectTitleBarSize.Width, rectTitleBarSize.Height)
            'タイトルバーの直下の本体部分の矩形
            rectBody = New Rectangle(0, rectTitleBarSize.Height, rectBodySize.Width, rectBodySize.Height)

            'ウインドのタイトル部分を作成する
            Dim gpTitle As New Drawing2D.GraphicsPath

            '上辺の左右の角を丸める円弧
            gpTitle.AddArc(rectLeft, 180, 90)
            gpTitle.AddArc(rectRight, 270, 90)

            Dim gpTitleArea As New Drawing2D.GraphicsPath
            ' The rectangle starts at y = 10, and the two 20-pixel arcs supply the rounded top;
            ' together they give the title bar shape with rounded upper corners.
            gpTitleArea.AddRectangle(New Rectangle(0, 10, rectTitleBar.Width - 1, rectTitleBar.Height))
            gpTitleArea.AddPath(gpTitle, True)  '上辺の2つの丸みを追加
            gpTitleArea.Flatten()

            'タイトルバーブラシグラデーション
            lgBrush = New Drawing2D.LinearGradientBrush(rectTitleBar, Color.White, Color.SandyBrown, Drawing2D.LinearGradientMode.Vertical)
            ' The gradient runs vertically from white at the top to SandyBrown over the height of
            ' the title bar rectangle.
            .FillPath(lgBrush, gpTitleArea)
            gpTitle.Dispose()
            gpTitleArea.Dispose()
            lgBrush.Dispose()
            lgBrush = Nothing

            'タイトル文字列用のブラシ
            drawBrush = New SolidBrush(Color.FromArgb(16, 48, 107))
            'フォーマットの作成
            Dim sf As New StringFormat()
            '文字の配置を指定
            sf.Alignment = StringAlignment.Near
            '折り返さずに描画する
            sf.FormatFlags = StringFormatFlags.NoWrap
            '省略記号は表示しない
            sf.Trimming = StringTrimming.None

            ' Y centres the text vertically in the title bar; the width leaves 23 pixels on the
            ' right for the close button.
            rectTitleArea = New Rectangle(0, 0, 0, 0) With {
             .X = 8,
             .Y = Convert.ToInt32((rectTitleBar.Height - titleSize.Height) / 2),
             .Width = Me.Width - 20 - 3,      '「×」アイコン描画幅を取り除く
             .Height = 3 + Convert.ToInt32(titleSize.Height)
            }

            'タイトル部のアイコン描画（必要ならば）
            If Me.Icon IsNot Nothing Then
                'アイコンのビットマップを取得する
                If bmpIcon IsNot Nothing Then bmpIcon.Dispose()
                ' Icon.ToBitmap produces a new bitmap each paint; the previous one was disposed
                ' just above.
                bmpIcon = Me.Icon.ToBitmap

                Dim rectIcon As New Rectangle(0, 0, 0, 0) With {
                 .X = 8,
                 .Y = Convert.ToInt32((rectTitleBar.Height - titleSize.Height) / 2),
                 .Width = 16,
                 .Height = 16
                    }

                'アイコンビットマップをタイトル部に描画
                .SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                ' The source rectangle is 32 by 32 pixels of the icon bitmap, scaled down into the
                ' 16 by 16 slot at the left of the title.
                .DrawImage(bmpIcon, rectIcon, 0, 0, 32, 32, GraphicsUnit.Pixel)
                .SmoothingMode = Drawing2D.SmoothingMode.None
                ' Shifts the title text right by the 16-pixel icon plus a 3-pixel gap; the text
                ' width is not reduced by the same amount.
                rectTitleArea.X += 16 + 3   'アイコン描画幅の16と3を足す
            End If

            '閉じるアイコンの描画
            rectCloseIcon = New Rectangle(0, 0, 0, 0) With {
             .X = Me.Width - 10 - 3 - 16 + 2,
             .Y = Convert.ToInt32((rectTitleBar.Height - titleSize.Height) / 2) + 2,
             .Width = 14,
             .Height = 14
            }
            ' The close button sits at X = Width - 27, for example 273 on a 300-pixel form, 14
            ' pixels square. It is drawn grey normally and dark blue while onCloseIcon is set by
            ' OnMouseMove.
            If Not onCloseIcon Then
                'アイコンの枠のペンを作成
                drawPen = New Pen(Color.FromArgb(148, 150, 148), 1)
            Else
                'アイコンの枠のペンを作成
                drawPen = New Pen(Color.FromArgb(16, 48, 107), 1)
            End If
            ' Four lines that stop one pixel short of each corner, which gives the button frame
            ' slightly rounded corners.
            .DrawLine(drawPen, rectCloseIcon.X + 1, rectCloseIcon.Y, rectCloseIcon.X + rectCloseIcon.Width - 1, rectCloseIcon.Y)
            .DrawLine(drawPen, rectCloseIcon.X, rectCloseIcon.Y + 1, rectCloseIcon.X, rectCloseIcon.Y + rectCloseIcon.Height - 1)
            .DrawLine(drawPen, rectCloseIcon.X + rectCloseIcon.Width, rectCloseIcon.Y + 1, rectCloseIcon.X + rectCloseIcon.Width, rectCloseIcon.Y + rectCloseIcon.Height - 1)
            .DrawLine(drawPen, rectCloseIcon.X + 1, rectCloseIcon.Y + rectCloseIcon.Height, rectCloseIcon.X + rectCloseIcon.Width - 1, rectCloseIcon.Y + rectCloseIcon.Height)
            drawPen.Dispose()
            drawPen = Nothing

            If Not onCloseIcon Then
                '「×」の形のペンを作成
                drawPen = New Pen(Color.FromArgb(148, 150, 148), 2)
            Else
                '「×」の形のペンを作成
                drawPen = New Pen(Color.FromArgb(16, 48, 107), 2)
            End If
            ' The two diagonals of the cross are inset by 3 pixels from each side of the frame.
            .DrawLine(drawPen, rectCloseIcon.X + 3, rectCloseIcon.Y + 3, rectCloseIcon.X + rectCloseIcon.Width - 3, rectCloseIcon.Y + rectCloseIcon.Height - 3)
            .DrawLine(drawPen, rectCloseIcon.X + rectCloseIcon.Width - 3, rectCloseIcon.Y + 3, rectCloseIcon.X + 3, rectCloseIcon.Y + rectCloseIcon.Height - 3)
            drawPen.Dispose()

            ' The frame lines lie on X + Width and Y + Height, which Rectangle.Contains excludes,
            ' so the rectangle grows by one to include them in hover hit tests and invalidation.
            rectCloseIcon.Width += 1
            rectCloseIcon.Height += 1

            '最小化アイコンの描画
            rectMinimizeIcon = New Rectangle(0, 0, 0, 0) With {
             .X = Me.Width - 10 - 6 - 32 + 2,
             .Y = Convert.ToInt32((rectTitleBar.Height - titleSize.Height) / 2) + 2,
             .Width = 14,
             .Height = 14
            }
            ' The minimize button sits at X = Width - 46, for example 254 on a 300-pixel form,
            ' left of the close button and using the same hover colours.
            If Not onMinimizeIcon Then
                'アイコンの枠のペンを作成
                drawPen = New Pen(Color.FromArgb(148, 150, 148), 1)
            Else
                'アイコンの枠のペンを作成
                drawPen = New Pen(Color.FromArgb(16, 48, 107), 1)
            End If
            .DrawLine(drawPen, rectMinimizeIcon.X + 1, rectMinimizeIcon.Y, rectMinimizeIcon.X + rectMinimizeIcon.Width - 1, rectMinimizeIcon.Y)
            .DrawLine(drawPen, rectMinimizeIcon.X, rectMinimizeIcon.Y + 1, rectMinimizeIcon.X, rectMinimizeIcon.Y + rectMinimizeIcon.Height - 1)
            .DrawLine(drawPen, rectMinimizeIcon.X + rectMinimizeIcon.Width, rectMinimizeIcon.Y + 1, rectMinimizeIcon.X + rectMinimizeIcon.Width, rectMinimizeIcon.Y + rectMinimizeIcon.Height - 1)
            .DrawLine(drawPen, rectMinimizeIcon.X + 1, rectMinimizeIcon.Y + rectMinimizeIcon.Height, rectMinimizeIcon.X + rectMinimizeIcon.Width - 1, rectMinimizeIcon.Y + rectMinimizeIcon.Height)
            drawPen.Dispose()
            drawPen = Nothing

            If Not onMinimizeIcon Then
                '「－」の形のペンを作成
                drawPen = New Pen(Color.FromArgb(148, 150, 148), 2)
            Else
                '「－」の形のペンを作成
                drawPen = New Pen(Color.FromArgb(16, 48, 107), 2)
            End If
            ' The dash is drawn 3 pixels above the bottom of the frame.
            .DrawLine(drawPen, rectMinimizeIcon.X + 3, rectMinimizeIcon.Y + rectMinimizeIcon.Height - 3, rectMinimizeIcon.X + rectMinimizeIcon.Width - 2, rectMinimizeIcon.Y + rectMinimizeIcon.Height - 3)
            drawPen.Dispose()
            rectMinimizeIcon.Width += 1
            rectMinimizeIcon.Height += 1

            ' Takes another 50 pixels off the text width so that the title is clipped before the
            ' two buttons; on a 300-pixel form, 277 becomes 227.
            rectTitleArea.Width -= 50

            'タイトルの文字列を描画する
            .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' NoWrap with no trimming means that a long title is cut at the box edge without an
            ' ellipsis.
            .DrawString(Me.Text, TitleFont, drawBrush, rectTitleArea, sf)
            'アンチエイリアスを無効にしておく
            .SmoothingMode = Drawing2D.SmoothingMode.None

            ' From here on rectTitleArea is the drag area: the full width from the top, with the
            ' height of the text box kept from above.
            rectTitleArea.X = 0
            rectTitleArea.Y = 0
            rectTitleArea.Width = Me.Width
            sf.Dispose()
            sf = Nothing
            drawBrush.Dispose()
            drawBrush = Nothing

            'ウインドウの本体部を作成する
            If windowMaximized Then
                '最大化されている場合
                drawBrush = New SolidBrush(Color.SandyBrown)
                ' Draws the body fill over the pink background below the title bar.
                .FillRectangle(drawBrush, rectBody)
                drawBrush.Dispose()
                drawBrush = Nothing
            End If

        End With


        '***ここから円弧を描画して(弧 = arc→4隅に丸みをつける）/ウインドウの枠を描画

        'ふちのペンを作成する
        drawPen = New Pen(Color.FromArgb(148, 150, 148), 1)

        '上辺部分の左右の角を丸く描く
        g.DrawArc(drawPen, rectLeft, 180, 90)
        ' The border pen follows the same two top arcs as the title path, and straight lines join
        ' them and form the sides and bottom.
        g.DrawArc(drawPen, rectRight, 270, 90)
        g.DrawLine(drawPen, 10, 0, Me.Width - 10, 0)
        g.DrawLine(drawPen, 0, 10, 0, Me.Height)
        g.DrawLine(drawPen, Me.Width - 1, 10, Me.Width - 1, Me.Height)
        g.DrawLine(drawPen, 0, Me.Height - 1, Me.Width, Me.Height - 1)

        drawPen.Dispose()
        drawPen = Nothing

        '余分なウインドウの角を削る→「リージョン」にて描画する
        If Me.Region IsNot Nothing Then
            ' The old Region is disposed before a new one is built, because each paint creates a
            ' new one.
            Me.Region.Dispose()
            Me.Region = Nothing
        End If
        ' The new region is built from 1-pixel rectangles for the non-pink corner pixels plus two
        ' large rectangles for the rest of the form.
        Dim gp As New Drawing2D.GraphicsPath
        ' Scans the top half of the left corner square, x 0 to 19 and y 0 to 9; pink pixels lie
        ' outside the arc and are left out, which rounds the corner.
        For x As Integer = rectLeft.X To rectLeft.Width - 1
            For y As Integer = rectLeft.Y To rectLeft.Height \ 2 - 1
                If Not IsSameColor(bmp.GetPixel(x, y), Color.Pink) Then
                    gp.AddRectangle(New Rectangle(x, y, 1, 1))
                End If
            Next
        Next
        ' Scans the top half of the right corner square, from Width - 20 to Width - 1.
        For x As Integer = rectRight.X + 1 To (rectRight.X + rectRight.Width)
            For y As Integer = rectRight.Y To (rectRight.Y + rectRight.Height \ 2 - 1)
                If Not IsSameColor(bmp.GetPixel(x, y), Color.Pink) Then
                    gp.AddRectangle(New Rectangle(x, y, 1, 1))
                End If
            Next
        Next
        ' Covers the top strip between the two corner squares, 10 pixels high.
        gp.AddRectangle(New Rectangle(rectLeft.Width, 0, Me.Width - 40, rectLeft.Height \ 2))
        ' Covers everything from y = 10 down, which holds no rounded parts.
        gp.AddRectangle(New Rectangle(0, rectLeft.Height \ 2, Me.Width, Me.Height))

        ' Setting Region clips both drawing and mouse input to the rounded shape.
        Me.Region = New Region(gp)
        gp.Dispose()

        '作成したビットマップをコントロールに描画
        e.Graphics.DrawImageUnscaled(bmp, 0, 0, Me.Width, Me.Height)
        ' The Graphics and the bitmap are created on every paint, so both are disposed here.
        g.Dispose()
        g = Nothing
        bmp.Dispose()
        bmp = Nothing
    End Sub

    ''' <summary>
    ''' Only sets the flag that IsMousePointerInArea checks.
    ''' </summary>
    Private Sub OnDisposed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Disposed
        isDisposing = True
    End Sub

    ''' <summary>
    ''' Only the left button starts a possible drag; OnMouseMove moves the form only while
    ''' isMouseDown is set.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            isMouseDown = True
            '（必要ならば）マウスがドラッグされ始めた位置を記憶する
            lastMousePosition = Control.MousePosition
        End If
    End Sub

    ''' <summary>
    ''' Releasing the left button always ends any drag, and then checks whether the release happened
    ''' over one of the two buttons.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            'ウインドウのドラッグを終了する
            isMouseDown = False
            windowMoving = False
            'ウインドウが閉じられるか？
            If MouseInCloseIconArea Then
                '閉じるアイコンの上でマウスがクリックされた場合
                Me.Close()
            End If
            ' Close raises FrmMain_Closing, which can cancel; if it is cancelled, the minimize
            ' check still runs.
            If MouseInMinimizeIconArea Then
                '最小化アイコンの上でマウスがクリックされた場合
                onMinimizeIcon = False  '次回の描画時にアイコンの色を戻すため
                'リージョンを削除してから最小化する
                Me.Region = Nothing
                ' The Region is removed before minimizing; the next OnPaint builds it again.
                ' FrmMain_Resize then moves the window to the tray.
                Me.WindowState = FormWindowState.Minimized
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the drag and snap logic while the button is held, and otherwise updates the hover state
    ''' of the two buttons.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        'マウスカーソルの位置を取得する
        Dim cursorPosition As Point = Control.MousePosition
        If isMouseDown Then
            ' A drag starts only when the button is held inside the title area. Once windowMoving
            ' is set, the drag continues even if the cursor slips out of the title strip.
            If MouseInTitleArea OrElse windowMoving Then
                'タイトル部がドラッグされたとき、あるいはウインドウが移動中の場合、以下の通り制御を行う
                Dim x As Integer = cursorPosition.X - lastMousePosition.X + Me.Location.X
                ' The new position is the old location plus the cursor movement since the last
                ' event; a move from (100,100) to (110,95) takes a form at (50,50) to (60,45).
                Dim y As Integer = cursorPosition.Y - lastMousePosition.Y + Me.Location.Y

                'ウインドウのスナップ機能=移動中のウインドウを画面の端にスナップ（吸着）させる機能
                If IsWindowSnappable Then
                    'デスクトップ左端にスナップする
                    If SnapHitTest(x, 0) Then
                        ' The horizontal checks run in order and the first match wins: left edge
                        ' first, then the right-side targets. A form whose left edge would land at
                        ' x = 3 snaps to 0.
                        x = 0
                        'クライアント領域の右端にスナップする
                    ElseIf SnapHitTest(x + Me.Width, Me.ClientRectangle.Width) Then
                        ' Compares the form's right edge with the form's own client width.
                        x = Me.ClientRectangle.Width - Me.Width
                        'プライマリスクリーンの作業領域の右端にスナップする
                    ElseIf SnapHitTest(x + Me.Width, Screen.PrimaryScreen.WorkingArea.Width) Then
                        x = Screen.PrimaryScreen.WorkingArea.Width - Me.Width
                    ElseIf MdiParent IsNot Nothing Then
                        'MDI子ウインドウであれば、MDI親フォームの右辺にスナップする
                        If SnapHitTest(x + Me.Width, MdiParent.ClientRectangle.Width - 4) Then
                            x = MdiParent.ClientRectangle.Width - Me.Width - 4
                        End If
                    End If
                    'デスクトップ上辺にスナップする
                    If SnapHitTest(y, 0) Then
                        ' The vertical checks follow the same order as the horizontal ones: top
                        ' edge, own client height, working area height, then the MDI parent.
                        y = 0
                        'クライアント領域の下端にスナップする
                    ElseIf SnapHitTest(y + Me.Height, Me.ClientRectangle.Height) Then
                        y = Me.ClientRectangle.Height - Me.Height
                        'プライマリスクリーンの作業領域の下端にスナップする
                    ElseIf SnapHitTest(y + Me.Height, Screen.PrimaryScreen.WorkingArea.Height) Then
                        y = Screen.PrimaryScreen.WorkingArea.Height - Me.Height
                    ElseIf MdiParent IsNot Nothing Then
                        'MDI子ウインドウであれば、MDI親フォームの下辺にスナップする
                        If SnapHitTest(y + Me.Height, MdiParent.ClientRectangle.Height - 4) Then
                            y = MdiParent.ClientRectangle.Height - Me.Height - 4
                        End If
                    End If
                End If

                ' After any snapping the form moves, and the current cursor position becomes the
                ' base for the next delta.
                Me.Location = New Point(x, y)

                '次回のために現在のマウスカーソルの位置を記憶する
                lastMousePosition = cursorPosition
                'ウインドウ移動中とする
                windowMoving = True
            End If
        Else
            'アイコンを押したままで描画された四角の外に移動した場合、描画が消せない
            'その対処が下記の処理
            'マウスカーソルをデフォルトにする
            Cursor = Cursors.Arrow
            ' Only the button rectangle is invalidated, so that OnPaint redraws it in the hover
            ' colour.
            If MouseInCloseIconArea Then
                '閉じるアイコンの上の場合
                onCloseIcon = True
                Invalidate(rectCloseIcon, False)   'アイコンの色を変えるため、描画を強制的に更新
            Else
                ' Invalidating only on the transition from inside to outside avoids a repaint on
                ' every move elsewhere.
                If onCloseIcon Then
                    'アイコンの上にあった時だけ処理をする
                    Invalidate(rectCloseIcon, False)   '同上
                End If

                onCloseIcon = False

            End If

            If MouseInMinimizeIconArea Then
                '最小化アイコンの上の場合
                onMinimizeIcon = True
                Invalidate(rectMinimizeIcon, False)   'アイコンに色を描画します
            Else
                If onMinimizeIcon Then
                    Invalidate(rectMinimizeIcon, False)   'アイコンの色を消去します。
                End If

                onMinimizeIcon = False
            End If

        End If

        ' These checks run whether or not a button is held; each shows the tooltip for 100 ms and
        ' then sleeps the UI thread for the same time.
        If MouseInCloseIconArea Then
            ToolTip.Show("閉じる", Me, (Me.Width - 10), 20, 100)
            Threading.Thread.Sleep(100)
        End If
        If MouseInMinimizeIconArea Then
            ToolTip.Show("最小化", Me, (Me.Width - 30), 20, 100)
            Threading.Thread.Sleep(100)
        End If
    End Sub


    ''' <summary>
    ''' Converts a screen point to client coordinates and tests it against one of the rectangles
    ''' stored by OnPaint; it returns False once the form has been disposed.
    ''' </summary>
    Private Function IsMousePointerInArea(ByVal pointerPosition As Point, ByVal area As Rectangle) As Boolean
        If Me.isDisposing = False Then
            Return area.Contains(Me.PointToClient(pointerPosition))
        End If
        Return False
    End Function

    ''' <summary>valueがsnapValueの前後5未満の範囲にあるかを返す</summary>
    Private Function SnapHitTest(ByVal value As Integer, ByVal snapValue As Integer) As Boolean
        ' The bounds are exclusive: with snapValue 0, values -4 to 4 snap and 5 or -5 do not.
        If value > snapValue - 5 AndAlso value < snapValue + 5 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares the ARGB channels one by one, because Color.Equals also compares the colour name,
    ''' and a pixel read with GetPixel would never equal the named Color.Pink.
    ''' </summary>
    Private Shared Function IsSameColor(ByVal color1 As Color, ByVal color2 As Color) As Boolean
        If color1.A <> color2.A Then
            Return False
        End If
        If color1.B <> color2.B Then
            Return False
        End If
        If color1.G <> color2.G Then
            Return False
        End If
        If color1.R <> color2.R Then
            Return False
        End If
        Return True
    End Function

    Private Sub FrmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Cancel keeps the window; OK goes on to CTI_End_cmd_Click, which ends the process.
        If MessageBox.Show("終了してもいいですか？", "確認", MessageBoxButtons.OKCancel) = DialogResult.Cancel Then
            ' Cancelling keeps the form open, and none of the shutdown steps run.
            e.Cancel = True
            Exit Sub
        End If
        ' CTI_End_cmd_Click saves the switches and finishes with End, so the code after the call
        ' is never reached.
        CTI_End_cmd_Click(CTI_End_cmd, Nothing)

    End Sub

    ''' <summary>
    ''' Builds the popup, prepares the log file and loads or gets the settings, saves them, opens
    ''' the agent and shows the form; in "Continue" mode it starts receiving straight away.
    ''' </summary>
    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form stays hidden while the settings are loaded, which can involve network calls and
        ' message boxes in Auto_Get.
        Me.Visible = False
        Application.DoEvents()
        Dim UserControl1 As New UserControl1
        ' Button1_Click shows this popup; it wraps a new UserControl1 anchored to Button1.
        popupWindow = New Popup(UserControl1, Button1)
        ' In "Continue" mode, the relaunch done by Loop_Timer_Tick, the log file in the working
        ' directory is kept; on a normal start it is deleted.
        If Cmd_Arg <> "Continue" Then
            If IO.File.Exists("LogFile.txt") Then
                IO.File.Delete("LogFile.txt")
            End If
        End If
        ' All keys are read from the "Prompt" section; the three switches pass through
        ' CIntErrZero, and the display time goes straight into the text box.
        If IO.File.Exists(IniFilePath) Then
            My_No_Text = ReadINI("My_No", "Prompt", "", IniFilePath)
            My_Port_Text = ReadINI("My_Port", "Prompt", "", IniFilePath)
            Server_IP_Text = ReadINI("Server_IP", "Prompt", "", IniFilePath)
            Server_Port_Text = ReadINI("Server_Port", "Prompt", "", IniFilePath)
            SIP_UserID_Text = ReadINI("SIP_UserID", "Prompt", "", IniFilePath)
            SIP_Password_Text = ReadINI("SIP_Password", "Prompt", "", IniFilePath)
            Get_Data_Disp_Time.Text = ReadINI("Get_Data_Disp_Time", "Prompt", "", IniFilePath)
            Debug_SW = CIntErrZero(ReadINI("Debug_SW", "Prompt", "", IniFilePath))
            SoundSW = CIntErrZero(ReadINI("Sound_SW", "Prompt", "", IniFilePath))
            PopupWin_SW = CIntErrZero(ReadINI("PopupWin_SW", "Prompt", "", IniFilePath))
        Else
            ' With no ini file, the connection settings come from Auto_Get and the three switches
            ' from the current radio buttons.
            Auto_Get()
            Get_Data_Disp_Time.Text = "5"
            If Debug_y.Checked = True Then
                Debug_SW = 1
            Else
                Debug_SW = 0
            End If
            If Sound_Y.Checked = True Then
                SoundSW = 1
            Else
                SoundSW = 0
            End If
            If PopupWin_1.Checked = True Then
                PopupWin_SW = 1
            Else
                PopupWin_SW = 0
            End If
        End If
        ' Data_Save writes the ini file in either case, so the file exists after the first run and
        ' Auto_Get is skipped from then on.
        Data_Save()
        CTI_Agent_Open()
        NotifyIcon1.Text = "超簡単ＣＴＩエージェント "
        Me.Visible = True
        Application.DoEvents()
        ' Relaunched instances resume receiving without user input.
        If Cmd_Arg = "Continue" Then
            CTI_Start_cmd_Click(CTI_Start_cmd, Nothing)
        End If
    End Sub

    Private Sub FrmMain_Resize(ByVal sender As System.Object, _
                                ByVal e As System.EventArgs) _
                                Handles MyBase.Resize

        ' Minimizing sends the window to the tray: the icon shows with a 500 ms balloon and the
        ' form is hidden. Returning to Normal removes the tray icon.
        If FormWindowState.Minimized = Me.WindowState Then
            '最小化にされている間

            ' アイコンの表示
            Me.NotifyIcon1.Visible = True
            'タスクトレイにアイコンを表示
            Me.NotifyIcon1.ShowBalloonTip(500)
            'アイコン上に吹き出しで表示　500ms
            Me.Hide()
            'メインフォームを非表示にする
        ElseIf FormWindowState.Normal = Me.WindowState Then
            ' アイコンの非表示
            Me.NotifyIcon1.Visible = False
            'タスクトレイアイコンを消す
        End If
    End Sub
    ''' <summary>
    ''' Any click on the tray icon restores the hidden form, which makes the Resize handler remove
    ''' the tray icon again.
    ''' </summary>
    Private Sub NotifyIcon1_MouseClick(ByVal sender As Object, _
                                       ByVal e As MouseEventArgs) _
                           Handles NotifyIcon1.MouseClick
        ' メインフォームの表示
        Me.Show()
        'メインフォームを表示する
        Me.WindowState = FormWindowState.Normal
        'メインフォームを通常の大きさに
    End Sub
    ''' <summary>
    ''' Any edit of the display time shows the start button.
    ''' </summary>
    Private Sub Get_Data_Disp_Time_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Get_Data_Disp_Time.TextChanged
        CTI_Start_cmd.Visible = True
    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the button being unchecked and the one being checked, so each
    ''' handler of a pair only acts when its own button becomes checked.
    ''' </summary>
    Private Sub Debug_y_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_y.CheckedChanged
        If Debug_y.Checked = True Then
            Debug_SW = 1
        End If
    End Sub
    Private Sub Debug_n_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Debug_n.CheckedChanged
        If Debug_n.Checked = True Then
            Debug_SW = 0
        End If
    End Sub
    Private Sub Sound_N_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sound_N.CheckedChanged
        If Sound_N.Checked = True Then
            SoundSW = 0
        End If
    End Sub

    Private Sub Sound_Y_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sound_Y.CheckedChanged
        If Sound_Y.Checked = True Then
            SoundSW = 1
        End If
    End Sub

    Private Sub PopupWin_1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PopupWin_1.CheckedChanged
        If PopupWin_1.Checked = True Then
            PopupWin_SW = 1
        End If
    End Sub

    Private Sub PopupWin_n_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PopupWin_n.CheckedChanged
        If PopupWin_n.Checked = True Then
            PopupWin_SW = 0
        End If
    End Sub
    ''' <summary>
    ''' Resets RestartSW, starts the agent and the UDP socket, replaces any running wait thread and
    ''' then stays in a DoEvents loop. The call does not return until RestartSW reaches 2.
    ''' </summary>
    Private Sub Start_Phase()
        RestartSW = 0
        ' **メニュー**
        Lab_Status.Text = ("受信開始-【ログイン-受信中】　　　　")
        Lab_Status.ForeColor = Color.Blue
        Lab_Status.Visible = True
        CTI_Agent_Start()
        'UDPソケットの初期化と受信待ちの開始
        UDP_Socket_Init()
        ' An older wait thread that is still running is aborted before a new one is created.
        If Thread_Wait IsNot Nothing Then
            If Thread_Wait.ThreadState <> Threading.ThreadState.Stopped Then
                Thread_Wait.Abort()
                Thread_Wait = Nothing
            End If
        End If
        ' A background thread does not keep the process alive after the form closes.
        Thread_Wait = New Thread(AddressOf UDP_Socket_Waiting) With {
            .IsBackground = True,
            .Name = "UDP_Socket_Waiting"
        }
        Thread_Wait.Start()

        ' DoEvents keeps the form, the tray icon and Loop_Timer responsive while this loop waits.
        Do Until RestartSW = 2
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' Undoes Start_Phase: updates the status label, aborts the wait thread and closes the UDP
    ''' socket.
    ''' </summary>
    Private Sub Finish_Phase()
        'キャンセルもしくは終了Clickした場合の処理
        Lab_Status.Text = ("受信終了-【ログアウト】　　　　　　 ")
        Lab_Status.ForeColor = Color.Blue
        ' The field is cleared, so a later Start_Phase or Finish_Phase sees no thread.
        If Thread_Wait IsNot Nothing Then
            Thread_Wait.Abort()
            Thread_Wait = Nothing
        End If
        UDP_Socket_Exit()
    End Sub

    ''' <summary>
    ''' Writes all ten settings to the "Prompt" section, copies the connection values into the CTI_
    ''' variables and GetData_DispTime, and sets the radio buttons to match the switches.
    ''' </summary>
    Private Sub Data_Save()
        '通信接続情報の書き込み
        WriteIni("My_No", "Prompt", My_No_Text, IniFilePath)
        WriteIni("My_Port", "Prompt", My_Port_Text, IniFilePath)
        WriteIni("Server_IP", "Prompt", Server_IP_Text, IniFilePath)
        WriteIni("Server_Port", "Prompt", Server_Port_Text, IniFilePath)
        WriteIni("SIP_UserID", "Prompt", SIP_UserID_Text, IniFilePath)
        WriteIni("SIP_Password", "Prompt", SIP_Password_Text, IniFilePath)
        WriteIni("Get_Data_Disp_Time", "Prompt", Get_Data_Disp_Time.Text, IniFilePath)

        WriteIni("Debug_SW", "Prompt", Debug_SW.ToString, IniFilePath)
        WriteIni("Sound_SW", "Prompt", SoundSW.ToString, IniFilePath)
        WriteIni("PopupWin_SW", "Prompt", PopupWin_SW.ToString, IniFilePath)

        ' The values go into the shared variables only after they have been written to the file.
        CTI_My_No = My_No_Text
        CTI_My_Port = My_Port_Text
        CTI_Server_IP = Server_IP_Text
        CTI_Server_Port = Server_Port_Text
        CTI_SIP_UserID = SIP_UserID_Text
        CTI_SIP_Password = SIP_Password_Text

        GetData_DispTime = Get_Data_Disp_Time.Text
        ' Checking a radio button fires its CheckedChanged handler, which sets the same switch
        ' value again, so the switches and the buttons stay consistent.
        If Debug_SW = 1 Then
            Debug_y.Checked = True
        Else
            Debug_n.Checked = True
        End If
        If SoundSW = 1 Then
            Sound_Y.Checked = True
        Else
            Sound_N.Checked = True
        End If
        If PopupWin_SW = 1 Then
            PopupWin_1.Checked = True
        Else
            PopupWin_n.Checked = True
        End If
    End Sub
    ''' <summary>
    ''' Fires after the one-hour interval set in CTI_Start_cmd_Click: it stops receiving, saves the
    ''' switches and display time, closes sw, then starts a new instance with "Continue" and ends
    ''' this one.
    ''' </summary>
    Private Sub Loop_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Loop_Timer.Tick
        Finish_Phase()
        If Debug_y.Checked = True Then
            Debug_SW = 1
        Else
            Debug_SW = 0
        End If
        If Sound_Y.Checked = True Then
            SoundSW = 1
        Else
            SoundSW = 0
        End If
        If PopupWin_1.Checked = True Then
            PopupWin_SW = 1
        Else
            PopupWin_SW = 0
        End If
        ' Only the display time and the three switches are written here; the connection settings
        ' in the file stay as they are.
        WriteIni("Get_Data_Disp_Time", "Prompt", Get_Data_Disp_Time.Text, IniFilePath)
        WriteIni("Debug_SW", "Prompt", Debug_SW.ToString, IniFilePath)
        WriteIni("Sound_SW", "Prompt", SoundSW.ToString, IniFilePath)
        WriteIni("PopupWin_SW", "Prompt", PopupWin_SW.ToString, IniFilePath)

        Try
            sw.Close()
            sw.Dispose()
        Catch ex As Exception

        End Try
        NotifyIcon1.Visible = False

        ' "Continue" is the value that FrmMain_Load compares Cmd_Arg with, so the new instance
        ' keeps the log and starts receiving.
        Process.Start("Tiny_CTI_Agent.exe", "Continue")
        End
    End Sub

    ''' <summary>
    ''' Gets a free extension from the home gateway whose address is in My.Settings.HomeGatewayIP,
    ''' registers this machine's MAC address for it, and fills the connection fields from the reply.
    ''' Every failure in the download and parse step shows a message and ends the process.
    ''' </summary>
    Private Sub Auto_Get()
        ' ■ 自動取得処理  Auto_Get()
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Dim wClient As New WebClient
        Dim IpTelNo As String = String.Empty
        Try
            ' With no network the process ends at once, because End stops everything without
            ' raising Closing.
            If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable = False Then
                MsgBox("ネットワークに接続されていません。確認してください。")
                Me.Cursor = System.Windows.Forms.Cursors.Default
                End
            End If

            Dim tmp As String
            Dim Tmp2 As String

            ' The first line of the reply carries a status code and the second line the free
            ' extension list.
            tmp = wClient.DownloadString("http://" & My.Settings.HomeGatewayIP & "/cas_tel_list/")   ' NTT WEBサーバーより一覧ページの内容を取得

            Dim sr As New StringReader(tmp)
            Tmp2 = sr.ReadLine()
            ' Mid is 1-based, so this takes characters 12 to 15 of the first line; only "0000"
            ' counts as success.
            Tmp2 = Mid(Tmp2, 12, 4)    ' LogStatus = 0000かどうか
            If Tmp2 <> "0000" Then
                MsgBox("貴方のネットワーク構成は、NTT対象外の機器を使用している様なので、「入力データの自動取得」機能は利用出来ません。" & vbCrLf & "本CTI_Agentシステムを使用するには手入力となります。" & vbCrLf & vbCrLf & _
                       "1).ホームゲートウェイのIPアドレスを「192.168.1.1」以外で設定している場合。" & vbCrLf & "2).MACアドレスが全て登録済みとなっている場合が考えられます。", MsgBoxStyle.Critical, "CTI_Agentシステム")
                sr.Close()
                Me.Cursor = System.Windows.Forms.Cursors.Default
                End
            Else
                Tmp2 = sr.ReadLine() ' 空き内線番号 ConfList=があるか？
                sr.Close()
            End If
            ' If the second line is missing, Tmp2 is Nothing and Replace throws; the Catch below
            ' then shows its message and ends.
            Tmp2 = Tmp2.Replace("ConfList=", "")   '　ConfList=の削除
            ' Empty entries are dropped, so a line such as "ConfList=3,4," gives {"3","4"} and an
            ' empty list gives zero entries.
            Dim lines() As String = Tmp2.Split({","c}, StringSplitOptions.RemoveEmptyEntries)   'カンマでSplit
            If lines.Length = 0 Then
                MsgBox("既にホームゲートウエイの内線が全て利用されています。" & vbCrLf & "内線番号に空きがありません。", MsgBoxStyle.Critical, "CTI_Agentシステム")
                Me.Cursor = System.Windows.Forms.Cursors.Default
                End
            End If
            ' The first free extension is taken.
            IpTelNo = lines(0)

        Catch ex As Exception
            MsgBox("貴方のネットワーク構成は、NTT対象外の機器を使用している様なので、本システムは使用する事が出来ません。" & vbCrLf & "本CTI_Agentシステムを使用するには手入力となります。" & vbCrLf & vbCrLf & _
                   "★ホームゲートウェイのIPアドレスを「192.168.1.1」以外で設定しているからです。", MsgBoxStyle.Critical, "CTI_Agentシステム")
            Me.Cursor = System.Windows.Forms.Cursors.Default
            End
        End Try

        'ここから内線電話の登録処理
        Dim myMac As String = GetMacAddress()
        ' The registration step is outside the Try, so an exception from here on goes back to
        ' FrmMain_Load.
        Dim IdTelUri As String = "http://" & My.Settings.HomeGatewayIP & "/cas_tel_conf/"    ' NTT web server の登録 URI
        Dim wClient2 As New WebClient()
        ' Posts the MAC address as id, term_type 1 and the chosen extension number as form fields.
        Dim postData As New Collections.Specialized.NameValueCollection From {
                        {"id", myMac},
                        {"term_type", "1"},                                                           ' Term_type = Sip Phone App
                        {"ip_tel_num", IpTelNo}
            }
        Dim result As Byte() = wClient2.UploadValues(IdTelUri, postData)  ' dataをNTTサーバにPostし、結果を取得
        wClient2.Dispose()

        Dim resStr As String = Encoding.UTF8.GetString(result)
        Dim sr2 As New StringReader(resStr)
        While sr2.Peek() > -1          '1行ずつ読んで行く
            Dim tmp1 As String = sr2.ReadLine()
            ' Each reply line is matched by its key prefix, and lines with other keys are ignored.
            If Mid(tmp1, 1, 11) = "ip_tel_num=" Then
                ' IndexOf is 0-based and Mid is 1-based, so adding 2 starts right after "="; for
                ' "username=abc", IndexOf is 8, Mid starts at 10 and returns "abc".
                Ip_Tel_NO = Mid(tmp1, tmp1.IndexOf("=") + 2)
            ElseIf Mid(tmp1, 1, 9) = "username=" Then
                UserName = Mid(tmp1, tmp1.IndexOf("=") + 2)
            ElseIf Mid(tmp1, 1, 9) = "password=" Then
                Password = Mid(tmp1, tmp1.IndexOf("=") + 2)
            End If

        End While
        sr2.Close()

        ' Port番号等をデフォールト値に登録。
        My_Port_Text = "25060"
        ' The server address is the gateway itself, with fixed ports 25060 locally and 5060 on the
        ' server, and a display time of 5.
        Server_IP_Text = My.Settings.HomeGatewayIP
        Server_Port_Text = "5060"
        Get_Data_Disp_Time.Text = "5"

        My_No_Text = Ip_Tel_NO
        SIP_UserID_Text = UserName
        SIP_Password_Text = Password
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Returns the physical address of the first interface in the order the platform lists them
    ''' whose status is Up, as a hex string; with no such interface it returns an empty string.
    ''' </summary>
    Private Shared Function GetMacAddress() As String
        For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            If nic.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up Then
                Return nic.GetPhysicalAddress().ToString
            End If
        Next
        Return ""
    End Function
    Private Sub CTI_Simulation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CTI_Simulation.Click
        ' Shows the simulation form modally and disposes it after it closes.
        Dim simuForm As New FrmSimu
        simuForm.ShowDialog(Me)
        simuForm.Dispose()
    End Sub

    ''' <summary>
    ''' Disables the button so that receiving cannot be started twice, minimizes to the tray, arms
    ''' the one-hour restart timer and enters Start_Phase, which blocks in its loop.
    ''' </summary>
    Private Sub CTI_Start_cmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CTI_Start_cmd.Click
        CTI_Start_cmd.Enabled = False
        Me.WindowState = FormWindowState.Minimized
        ' 3,600,000 ms is one hour.
        Loop_Timer.Interval = 3600000
        Loop_Timer.Enabled = True
        Start_Phase()
    End Sub

    ''' <summary>
    ''' Saves the switches and display time. If receiving never started (RestartSW = 0) it ends at
    ''' once; otherwise it waits for RestartSW to be 1, 2 or 3, stops receiving, closes sw and ends.
    ''' </summary>
    Private Sub CTI_End_cmd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CTI_End_cmd.Click
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        If Debug_y.Checked = True Then
            Debug_SW = 1
        Else
            Debug_SW = 0
        End If
        If Sound_Y.Checked = True Then
            SoundSW = 1
        Else
            SoundSW = 0
        End If
        If PopupWin_1.Checked = True Then
            PopupWin_SW = 1
        Else
            PopupWin_SW = 0
        End If
        WriteIni("Get_Data_Disp_Time", "Prompt", Get_Data_Disp_Time.Text, IniFilePath)
        WriteIni("Debug_SW", "Prompt", Debug_SW.ToString, IniFilePath)
        WriteIni("Sound_SW", "Prompt", SoundSW.ToString, IniFilePath)
        WriteIni("PopupWin_SW", "Prompt", PopupWin_SW.ToString, IniFilePath)
        ' RestartSW is 0 after Start_Phase begins and also before it ever runs, and in both cases
        ' this branch is taken.
        If RestartSW = 0 Then
            Me.Cursor = System.Windows.Forms.Cursors.Default
            NotifyIcon1.Visible = False
            Dim prcOld As System.Diagnostics.Process()
            ' The process list can include this process itself, and then Kill ends it before End
            ' is reached.
            prcOld = System.Diagnostics.Process.GetProcessesByName("Tiny_CTI_Agent")

            Dim i As Integer
            For i = 0 To prcOld.Length - 1
                prcOld(i).Kill()
            Next

            End
        End If

        ' DoEvents keeps the UI alive while RestartSW has not yet reached one of the three values.
        Do Until RestartSW = 1 Or RestartSW = 2 Or RestartSW = 3
            Application.DoEvents()
        Loop

        ' sw is closed only after Finish_Phase, and the check for Nothing avoids an exception on
        ' an unopened writer.
        Finish_Phase()
        Try
            If sw IsNot Nothing Then
                sw.Close()
                sw.Dispose()
            End If
        Catch ex As Exception

        End Try
        Me.Cursor = System.Windows.Forms.Cursors.Default
        NotifyIcon1.Visible = False
        Dim prcOld2 As System.Diagnostics.Process()
        prcOld2 = System.Diagnostics.Process.GetProcessesByName("Tiny_CTI_Agent")

        For Each Item As System.Diagnostics.Process In prcOld2
            Item.Kill()
        Next

        End
    End Sub

    ' 埋め込み資源の取得関数
    Protected Friend Function LoadResource(
    ByVal ResourceName As String
    ) As System.IO.MemoryStream
        ' Returns Nothing when no manifest resource has this name, and otherwise a MemoryStream
        ' with a copy of its bytes.
        Dim s As System.IO.Stream = _
        System.Reflection.Assembly.GetExecutingAssembly( _
         ).GetManifestResourceStream(ResourceName)
        If s Is Nothing Then
            Return Nothing
        End If
        ' The buffer is sized to the whole resource stream.
        Dim Buffer As Byte() = New Byte(s.Length - 1) {}
        ' One Read call fills the buffer, and the MemoryStream covers only the bytes that call
        ' returned.
        Dim ReadLength As Integer = s.Read(Buffer, 0, s.Length)
        Return New System.IO.MemoryStream(Buffer, 0, ReadLength)
    End Function

    ''' <summary>
    ''' Writes an embedded executable resource to a file in the current directory, runs it and waits
    ''' for it to exit, then deletes the file.
    ''' </summary>
    Private Sub List_cmd_Click(sender As Object, e As EventArgs) Handles List_cmd.Click

        Cursor.Current = Cursors.WaitCursor
        'アセンブリを取得
        Dim asm As System.Reflection.Assembly = Me.GetType().Assembly
        '貼り付けた実行ファイルリソースをストリームとして取得
        Dim MyStream As Stream = LoadResource(Me.GetType.Namespace & ".Tiny_CTI_Agent Ver.2.15.EXE")
        '実行ファイルを出力するパス
        Dim fileName As String = "Pelneto.exe"
        Dim numBytesRead As Integer = 0
        ' The stream must be non-Nothing; LoadResource returns Nothing for a name it cannot find.
        Dim numBytesToRead As Integer = MyStream.Length
        Dim FileImage(MyStream.Length - 1) As Byte
        ' An empty Dir result means that no file with that name exists yet; otherwise the old copy
        ' is deleted first.
        If Dir(fileName) = "" Then
        Else
            Kill(fileName)  'すでにファイルが存在する場合削除して
        End If
        'ファイルへ出力する
        While numBytesToRead + 1 > 0
            ' Reads until Read returns 0, moving the offset forward by each chunk.
            Dim n As Integer = MyStream.Read(FileImage, numBytesRead, numBytesToRead)

            If n = 0 Then
                Exit While
            End If

            numBytesRead += n
            numBytesToRead -= n
        End While

        ' FileMode.Create truncates any file that exists, and the whole buffer is written in one
        ' call.
        Dim mecStream As New FileStream(fileName, FileMode.Create)
        mecStream.Write(FileImage, 0, FileImage.Length)
        mecStream.Close()


        Dim proc As Process = New Process()
        proc.StartInfo.FileName = fileName
        ' WaitForExit blocks the UI thread until the program closes, so the file is not deleted
        ' while it is in use.
        proc.Start()
        proc.WaitForExit()
        Kill(fileName)
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Shows the popup created in FrmMain_Load.
        popupWindow.Show()
    End Sub
    Private Sub HelpIcon_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpIcon.MouseEnter
        'Balloonヘルプオブジェクトを作成し、表示する
        aForm = New BalloonHelp
        ' A new balloon is created on each mouse enter and positioned next to HelpIcon.
        aForm.SetBalloonPosition(Me, HelpIcon)
        aForm.Show()

    End Sub

    Private Sub HelpIcon_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpIcon.MouseLeave
        'Balloonヘルプオブジェクトをクローズ
        aForm.Close()
        ' The balloon from MouseEnter is closed and disposed, and the field is cleared until the
        ' next enter.
        aForm.Dispose()
        aForm = Nothing
    End Sub
End Class
