' Runs a SIP user agent over UDP that registers an extension with a server, answers incoming calls
' and pops up the caller's number and name. Each outgoing message is built as text, encoded as
' Shift_JIS and sent through SocketUDPCtrl1. Replies come in through its DataArrival event into
' the shared Recv_String_Data, which Waiting polls while it pumps window messages. Registration
' sends SendRegister and then, on a 401 challenge, RE_SendRegister with a digest from SetResponse;
' unregistering repeats this pattern with Expires: 0. UDP_Socket_Waiting answers INVITE, CANCEL,
' BYE and ACK in a loop until UDP_Socket_Exit sets INVITE_SW. CTI_Agent_Open must run before any
' send, and CTI_Agent_Start before logging, because Trace flushes sw.
Option Strict On
Imports System
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography

Imports System.Threading

Module Cti_Module
    ''' <summary>
    ''' These connection settings are read whenever a message is built. The two port strings go
    ''' through CIntErrZero, so a non-numeric port becomes 0.
    ''' </summary>
    Public CTI_My_No As String
    Public CTI_My_Port As String
    Public CTI_Server_IP As String
    Public CTI_Server_Port As String
    Public CTI_SIP_UserID As String
    Public CTI_SIP_Password As String
    ''' <summary>
    ''' CTI_Agent_Open sets this to the host's first IPv4 address, and it is used in the Via,
    ''' Call-ID and Contact headers. If the host has no IPv4 address, it stays unset.
    ''' </summary>
    Public CTI_HostIPAdress As String          'ホストコンピュータのIPアドレス
    ''' <summary>
    ''' Popup display time held as text. The SetValue methods convert it with CInt, which throws on
    ''' a non-numeric value.
    ''' </summary>
    Public GetData_DispTime As String

    Private ReadOnly SendDataCount As Integer  = 0          '送信件数
    Private ReadOnly SendDataSize As Integer   = 0          '送信データサイズ
    Private ReadOnly RecvDataCount As Integer  = 0          '受信件数
    Private ReadOnly RecvDataSize As Long      = 0          '受信データサイズ

    ''' <summary>
    ''' The last received message that the parsing methods read. DataArrival clears it. SetResponse
    ''' and RE_SendRegister expect it to hold the 401 challenge when they run.
    ''' </summary>
    Private REGI_Recv_Data As String
    ''' <summary>
    ''' SendRegister stores the REGISTER text it sent here, and SendRegisterExit rebuilds the
    ''' unregister request from it line by line.
    ''' </summary>
    Private SaveREGI_Data1 As String      ' REGISTER時、受信メッセージ保存
    ''' <summary>
    ''' RE_SendRegister sets this to the authenticated REGISTER it sent. UDP_Socket_Exit later
    ''' overwrites it with the 401 reply that RE_SendRegisterExit parses.
    ''' </summary>
    Private SaveREGI_Data2 As String      ' Re_REGISTER時、受信メッセージ保存
    ''' <summary>
    ''' The INVITE being answered. INVITE_100Trying, Send_486Busy and INVITE_180Ringing copy their
    ''' headers from it.
    ''' </summary>
    Private SaveREGI_Data3 As String      ' 通話中受信メッセージ保存
    Private SaveRE100Trying As String     ' 100 Trying時、受信メッセージ保存
    Private ReadOnly Save200OK As String        ' 200 OK時、受信メッセージ保存
    Private SaveCANCEL As String          ' 通知終了時、発信場所からのキャンセル時受信メッセージ保存
    Private ByeCANCEL As String           ' 通知終了時、受信場所からのキャンセル時受信メッセージ保存
    ''' <summary>
    ''' Set to 1 after a busy reply and reset to 0 only when an INVITE arrives with no call active.
    ''' While it is 1, every ACK that arrives shows the waiting-call popup.
    ''' </summary>
    Private SW_486 As Integer             ' 通話中に他の着信受け時、処理済スイッチ、0:処理済、1:処理中
    ''' <summary>
    ''' Gate between sending and receiving. It is 0 while a message is being sent and logged, and 1
    ''' once that finishes. DataArrival holds an incoming message until it reads 1. It starts at 0,
    ''' so nothing is published before the first send completes.
    ''' </summary>
    Private LogText_SW As Integer
    ''' <summary>
    ''' Number of the call in progress, where empty means idle. It is set when an INVITE is
    ''' accepted, and cleared on CANCEL, on BYE and on entry to UDP_Socket_Waiting.
    ''' </summary>
    Private From_TelNo As String = String.Empty
    Private From_User_Name As String
    ''' <summary>
    ''' First line of the last message sent or received, kept only for trace output.
    ''' </summary>
    Private FirstRec As String

    ''' <summary>
    ''' When 1, the full text of each message is logged in addition to the first-line traces.
    ''' </summary>
    Public Debug_SW As Integer
    Public SoundSW As Integer             ' 0:音源出力しない、1:音源出力する
    Public PopupWin_SW As Integer         ' 0:姓名電話番号ウィドウ出力しない、1:出力する
    ''' <summary>
    ''' UDP_Socket_Waiting keeps looping while this is 0; UDP_Socket_Exit sets it to 1.
    ''' </summary>
    Public INVITE_SW As Integer
    ''' <summary>
    ''' Set to 1 after registration succeeds, to 2 when UDP_Socket_Waiting returns, and to 3 after
    ''' UDP_Socket_Exit.
    ''' </summary>
    Public RestartSW As Integer
    ''' <summary>
    ''' Caller number taken from an INVITE's From line, or "who" if none is found. It is the lookup
    ''' key for UserName and the input to SplitTelNumber.
    ''' </summary>
    Public From_NO As String
    ''' <summary>
    ''' Mailbox between DataArrival and Waiting. Callers clear it, DataArrival fills it, and Waiting
    ''' returns once it is non-empty.
    ''' </summary>
    Public Recv_String_Data As String

    ''' <summary>
    ''' CSeq counter. SendRegister and SendRegisterExit use its current value; the other senders
    ''' increment it first. So the first REGISTER carries 1, and the authenticated REGISTER that
    ''' follows carries 2.
    ''' </summary>
    Private CSeqREGISTER As Integer = 1
    ''' <summary>
    ''' Pieces of the first REGISTER. RE_SendRegister and SendRegisterExit also reuse SendMess1 as a
    ''' line buffer.
    ''' </summary>
    Private SendMess1 As String
    Private SendMess2 As String
    Private SendMess3 As String
    Private ReadOnly Get_HashString As String

    ''' <summary>
    ''' UDP endpoint for all traffic. Its DataArrival and Error events are handled further down.
    ''' </summary>
    Public WithEvents SocketUDPCtrl1 As New SocketUDPCtrl
    ''' <summary>
    ''' Used by the SetValue_N and SetValue1_N paths, which run when PopupWin_SW is not 1.
    ''' </summary>
    Public WithEvents PopupNotifier1 As PopupNotifier
    ''' <summary>
    ''' Styled in Sub New. It is used when PopupWin_SW is 1, with each call marshalled through its
    ''' Invoke.
    ''' </summary>
    Public WithEvents TaskbarNotifier1 As New TaskBarNotifier

    ''' <summary>
    ''' Worker threads for the caller popup (Thread) and the waiting-call popup (Thread1). Starting
    ''' a new popup aborts the previous thread if it has not stopped.
    ''' </summary>
    Private Thread As Thread
    Private Thread1 As Thread

    Public Cmd_Arg As String
    ''' <summary>
    ''' Log writer that CTI_Agent_Start installs as Console output. Trace flushes it after each
    ''' line.
    ''' </summary>
    Public sw As StreamWriter

    'INiの読み込み・書き込みのAPIをラップして使いやすくした
    ''' <summary>
    ''' GetPrivateProfileString returns Defaults when the section, key or file is absent.
    ''' </summary>
    Public Function ReadINI(ByVal ApName As String, ByVal KeyName As String,
                            ByVal Defaults As String, ByVal Filename As String) As String
        Dim s As String
        Dim result As String

        ' The 255-space buffer receives the value followed by a null character, and Left keeps
        ' everything before the first null. For a stored value of 5060, the buffer starts with
        ' "5060" and a null, so the result is "5060".
        s = Space(255)
        GetPrivateProfileString(ApName, KeyName, Defaults, s, Len(s), Filename)
        result = Left(s, InStr(s, vbNullChar) - 1)

        Return result
    End Function

    Public Sub WriteIni(ByVal ApName As String, ByVal KeyName As String,
                        ByVal Param As String, ByVal Filename As String)
        ' Writes Param under KeyName in section ApName of the file through the Win32 profile API.
        WritePrivateProfileString(ApName, KeyName, Param, Filename)
    End Sub

    ''' <summary>
    ''' In a Module, Sub New runs once before the module is first used. It gives the taskbar
    ''' notifier its skin bitmap with magenta (255,0,255) as the colour argument, and sets the areas
    ''' where header, title, text and time are drawn.
    ''' </summary>
    Sub New()
        TaskbarNotifier1.SetBackgroundBitmap(New Bitmap(My.Resources.skin), Color.FromArgb(255, 0, 255))
        TaskbarNotifier1.HeaderRectangle = New Rectangle(5, 0, 200, 20)
        TaskbarNotifier1.TitleRectangle = New Rectangle(60, 22, 140, 40)
        TaskbarNotifier1.TextRectangle = New Rectangle(35, 24, 160, 75)
        TaskbarNotifier1.TimeRectangle = New Rectangle(35, 53, 190, 55)
        TaskbarNotifier1.DrawTextFocusRect = True
        TaskbarNotifier1.KeepVisibleOnMouseOver = True
    End Sub

    ''' <summary>
    ''' Resolves the local IPv4 address, opens the UDP socket toward the server, then binds it to
    ''' the local port. SendRegister and the other senders rely on these endpoint values.
    ''' </summary>
    Public Sub CTI_Agent_Open()
        ' -------- IPアドレスの取得
        For Each add As IPAddress In Dns.GetHostEntry(Dns.GetHostName()).AddressList
            ' Takes the first address in the host entry with the InterNetwork family and stops;
            ' IPv6 addresses are skipped.
            If (add.AddressFamily = AddressFamily.InterNetwork) Then
                CTI_HostIPAdress = add.ToString()
                Exit For
            End If
        Next

        SocketUDPCtrl1.RemoteIP = CTI_Server_IP
        SocketUDPCtrl1.RemotePort = CIntErrZero(CTI_Server_Port)
        SocketUDPCtrl1.BindIP = CTI_HostIPAdress
        SocketUDPCtrl1.Open()

        ' The socket is opened first and bound only after a 300 ms pause. LocalPort is assigned
        ' only in this second step.
        System.Threading.Thread.Sleep(300)

        SocketUDPCtrl1.RemoteIP = CTI_Server_IP
        SocketUDPCtrl1.BindIP = CTI_HostIPAdress
        SocketUDPCtrl1.LocalPort = CIntErrZero(CTI_My_Port)
        SocketUDPCtrl1.Bind()
    End Sub

    ''' <summary>
    ''' Opens LogFile.txt relative to the current directory in append mode as UTF-8, then redirects
    ''' every Console write into it. From then on, Trace and Console.WriteLine both land in the
    ''' file.
    ''' </summary>
    Public Sub CTI_Agent_Start()
        '----------------------------'
        ' LogFile作成
        '----------------------------'
        sw = New StreamWriter("LogFile.txt", True, System.Text.Encoding.UTF8)
        Console.SetOut(sw)

        '----------------------------------'
        ' CTIサーバへ登録、UDP_Socket_Init
        '----------------------------------'
        Trace("***** : 電話番号受信開始")
    End Sub
    ''' <summary>
    ''' Registers with the server in up to four steps: send REGISTER, wait for the reply, answer a
    ''' 401 challenge with an authenticated REGISTER, and wait again. On success RestartSW becomes
    ''' 1. A rejected login or an unexpected reply ends the process with End. A 5xx reply is only
    ''' logged, and the method returns with RestartSW unchanged.
    ''' </summary>
    Public Sub UDP_Socket_Init()

        '--------------------------------------------------------'
        ' 1: UDP Client Request(send)
        '--------------------------------------------------------'
        SendRegister()
        '--------------------------------------------------------'
        ' 2: UDP Client Reply(recv)
        '--------------------------------------------------------'
        Recv_String_Data = String.Empty

        ' Blocks here until DataArrival delivers a reply. Waiting has no timeout.
        Waiting()
        If Recv_String_Data.Contains("401 Unauthorized") Then
            ' REGI_Recv_Data must hold the challenge before RE_SendRegister runs, because both it
            ' and SetResponse parse the WWW-Authenticate line from it.
            REGI_Recv_Data = Recv_String_Data

            FirstRecGet(Recv_String_Data, FirstRec)
            Trace("<-2--- Status: " & FirstRec)
            If Debug_SW = 1 Then
                Console.WriteLine(Recv_String_Data)
            End If
            LogText_SW = 1

            '--------------------------------------------------------'
            ' 3: UDP Client Request(send) 
            '--------------------------------------------------------'

            '-----------------------------------'
            ' CTIサーバへ再登録、Re_SendRegister'
            '-----------------------------------'
            RE_SendRegister()

            '--------------------------------------------------------'
            ' 4: UDP Client Reply(recv)
            '--------------------------------------------------------'
            Recv_String_Data = String.Empty
            Waiting()
            ' A 200 OK to the authenticated REGISTER means registration succeeded.
            If Recv_String_Data.Contains("200 OK") Then
                REGI_Recv_Data = Recv_String_Data
                FirstRecGet(Recv_String_Data, FirstRec)
                Trace("<-4--- Status: " & FirstRec)
                If Debug_SW = 1 Then
                    Console.WriteLine(Recv_String_Data)
                End If
                LogText_SW = 1

                RestartSW = 1
            ElseIf Recv_String_Data.Contains("401 Unauthorized") Then
                REGI_Recv_Data = Recv_String_Data
                FirstRecGet(Recv_String_Data, FirstRec)
                Trace("<---- Status: " & FirstRec)
                If Debug_SW = 1 Then
                    Console.WriteLine(Recv_String_Data)
                End If
                LogText_SW = 1
                Console.WriteLine("[" + String.Format("{0:yy/MM/dd hh:mm:ss.fff}", DateTime.Now) + "] " + "＊＊＊＊＊　＜＜内線番号／SIP UserID／SIP Passwordの関係に入力ミスあり。＞＞　＊＊＊＊＊")
                FrmMain.Lab_Status.Text = "入力データにミスが有ります。"
                FrmMain.Lab_Status.ForeColor = Color.Red
                FrmMain.Lab_Status.Visible = True
                sw.Close()
                MsgBox("入力パラメータに誤りが有ります。" & vbCrLf &
                       "内線番号／SIP UserID／SIP Passwordを再度チェックして下さい。",
                       MsgBoxStyle.Critical, _
                       "CTI_Agent:ログインエラー")
                FrmMain.NotifyIcon1.Visible = False
                End
            Else
                ' Any other reply to the authenticated REGISTER is logged in full and also ends
                ' the process.
                Console.WriteLine("＊＊＊＊＊　＜＜想定外の受信データです。このデータの処理ロジックを追加すべし！！！！！＞＞　＊＊＊＊＊")
                REGI_Recv_Data = Recv_String_Data
                FirstRecGet(Recv_String_Data, FirstRec)
                Trace("<---- 想定外: " & FirstRec)
                Console.WriteLine(Recv_String_Data)
                Trace("***** : 電話番号受信 想定外")
                MsgBox("想定外の受信データです。" & vbCrLf & _
                       "このデータの処理ロジックを追加すべし！-01。", _
                       MsgBoxStyle.Critical, _
                       "CTI_Agent:ロジック追加[UDP_Socket_Init]")

                sw.Close()
                sw.Dispose()
                FrmMain.NotifyIcon1.Visible = False
                End
            End If
        ElseIf Recv_String_Data.Contains("500 Server Internal Error") Then
            Trace("<---- Error: 500 Server Internal Error")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("501 Not Implemented") Then
            Trace("<---- Error: 501 Not Implemented")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("502 Bad Gateway") Then
            Trace("<---- Error: 502 Bad Gateway")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("503 Service Unavailable") Then
            Trace("<---- Error: 503 Service Unavailable")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("504 Server Time-out") Then
            Trace("<---- Error: 504 Server Time-out")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("505 Version Not Supported") Then
            Trace("<---- Error: 505 Version Not Supported")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        ElseIf Recv_String_Data.Contains("513 Message Too Large") Then
            Trace("<---- Error: 513 Message Too Large")
            Console.WriteLine(Recv_String_Data)
            LogText_SW = 1
        Else
            ' Any first reply not listed above, including one without a 401, is logged and ends
            ' the process.
            Console.WriteLine("＊＊＊＊＊　＜＜想定外の受信データです。このデータの処理ロジックを追加すべし！！！！。＞＞　＊＊＊＊＊")
            REGI_Recv_Data = Recv_String_Data
            FirstRecGet(Recv_String_Data, FirstRec)
            Trace("<---- 想定外: " & FirstRec)
            Console.WriteLine(Recv_String_Data)
            Trace("***** : 電話番号受信 想定外")
            MsgBox("想定外の受信データです。" & vbCrLf & _
                   "このデータの処理ロジックを追加すべし！-02。", _
                   MsgBoxStyle.Critical, _
                   "CTI_Agent:ロジック追加[UDP_Socket_Init]")
            Application.DoEvents()
            sw.Close()
            sw.Dispose()
            FrmMain.NotifyIcon1.Visible = False
            End
        End If
    End Sub
    ''' <summary>
    ''' Builds a 180 Ringing response from the INVITE held in SaveREGI_Data3. Its Contact header is
    ''' taken from the INVITE's request line.
    ''' </summary>
    Private Sub INVITE_180Ringing()
        Dim Message As String
        Dim TextReadTmp2 As String
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        Dim LogText As String = String.Empty
        CSeqREGISTER = CSeqREGISTER + 1

        Message = "SIP/2.0 180 Ringing" & vbCrLf
        ' Skips lines up to the INVITE request line and keeps that line in LogText for the Contact
        ' header.
        Dim r2 As New StringReader(SaveREGI_Data3)
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 6) = "INVITE" Then
                LogText = TextReadTmp2
                Exit While
            End If
        End While
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 4) = "Via:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 5) = "From:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 3) = "To:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                ' This response uses the fixed text "CSeq: 1 INVITE" rather than copying the
                ' request's CSeq line.
                Message = Message & "CSeq: 1 INVITE" & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 8) = "Call-ID:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                ' The Contact value is the request URI with the method and version stripped. For
                ' example, "INVITE sip:200@host SIP/2.0" becomes "Contact: <sip:200@host>".
                Message = Message & "Contact: <" & LogText.Replace("INVITE ", "").Replace(" SIP/2.0", "") & ">" & vbCrLf
                Message = Message & "Content-Length: 0" & vbCrLf
                Exit While
            End If
        End While
        r2.Close()
        Message = Message & vbCrLf & vbCrLf
        Send_Data = Message
        ' Sent as Shift_JIS. LogText_SW stays 0 during the send so that DataArrival holds back any
        ' reply until logging is done.
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        SaveRE100Trying = Send_Data
        FirstRecGet(Send_Data, FirstRec)
        Trace("----> Status:  " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1

    End Sub
    ''' <summary>
    ''' Builds a 486 Busy Here response from the second INVITE stored in SaveREGI_Data3.
    ''' UDP_Socket_Waiting sends it right after the 100 Trying when a call is already active.
    ''' </summary>
    Private Sub Send_486Busy()
        Dim Message As String
        Dim TextReadTmp2 As String
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        CSeqREGISTER = CSeqREGISTER + 1

        Message = "SIP/2.0 486 Busy Here" & vbCrLf
        Dim r2 As New StringReader(SaveREGI_Data3)
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 6) = "INVITE" Then
                Exit While
            End If
        End While
        ' Same copying rules as INVITE_100Trying: stops at Call-ID, and CSeq is the INVITE's.
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 4) = "Via:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 5) = "From:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 3) = "To:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & CSeqGet(SaveREGI_Data3) & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 8) = "Call-ID:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & "Server:CtiAgent/1.0.0" & vbCrLf
                Message = Message & "Content-Length: 0" & vbCrLf
                Exit While
            End If
        End While
        r2.Close()
        Message = Message & vbCrLf & vbCrLf
        Send_Data = Message
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        ' The busy response text overwrites SaveRE100Trying as well.
        SaveRE100Trying = Send_Data
        FirstRecGet(Send_Data, FirstRec)
        Trace("----> Status:  " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub
    ''' <summary>
    ''' Main receive loop. Each pass waits for one message and branches on its text. An INVITE is
    ''' answered with 100 Trying plus either a popup or 486 Busy. CANCEL and BYE get 200 OK and mark
    ''' the line idle. An ACK after a busy reply shows the waiting-call popup. Anything else ends
    ''' the process.
    ''' </summary>
    Public Sub UDP_Socket_Waiting()
        Dim TextReadTmp2 As String
        Dim Line_Cnt As Integer

        Trace("----------------- : UDP_Socket_Waiting Enter")
        ' Clearing From_TelNo treats the line as idle, so the first INVITE on entry gets a popup
        ' rather than a busy reply.
        From_TelNo = String.Empty
        INVITE_SW = 0
        ' INVITE_SW is tested only at the top of each pass. After UDP_Socket_Exit sets it, the
        ' loop ends only once the current Waiting call has returned with a message.
        While INVITE_SW = 0
            Recv_String_Data = String.Empty

            Waiting()
            REGI_Recv_Data = Recv_String_Data
            FirstRecGet(REGI_Recv_Data, FirstRec)
            If Recv_String_Data.Contains("INVITE sip") Then
                Trace("<-5--- Request: " & FirstRec)
            ElseIf Recv_String_Data.Contains("CANCEL sip") Then
                Trace("<-7--- Request: " & FirstRec)
            End If


            If Debug_SW = 1 Then
                Console.WriteLine(Recv_String_Data)
            End If
            LogText_SW = 1

            If Recv_String_Data.Contains("INVITE sip") Then
                Dim r2 As New StringReader(REGI_Recv_Data)
                Line_Cnt = 0
                ' Defaults that remain when the INVITE has no usable From line.
                From_NO = "who"
                From_User_Name = "発信者 不明"
                While r2.Peek() > -1
                    TextReadTmp2 = r2.ReadLine

                    If Line_Cnt = 0 Then
                        Line_Cnt = 1
                    End If
                    ' Only a From line that starts with a quoted display name is parsed. The text
                    ' before the last "<sip" is kept, Mid(...,7) drops the six characters "From:
                    ' ", and the quotes are removed. A From line without a quote leaves From_NO as
                    ' "who".
                    If Mid(TextReadTmp2, 1, 7) = "From: """ Then
                        Dim SipPos As Integer = TextReadTmp2.LastIndexOf("<sip")
                        If SipPos >= 0 Then
                            From_NO = Mid(TextReadTmp2, 1, SipPos)
                            From_NO = Mid(From_NO, 7).Replace("""", "")
                        End If
                    End If
                End While
                r2.Close()

                ' A second INVITE during a call gets 100 Trying and then 486 Busy Here. SW_486 = 1
                ' makes the following ACK show the waiting-call popup for the From_NO parsed above.
                If From_TelNo <> String.Empty Then
                    SaveREGI_Data3 = REGI_Recv_Data
                    INVITE_100Trying()

                    Send_486Busy()
                    SW_486 = 1
                Else
                    ' Idle line: the 100 Trying goes out first, then the ring tone, then the
                    ' popup.
                    SaveREGI_Data3 = REGI_Recv_Data
                    INVITE_100Trying()

                    If SoundSW = 1 Then
                        ' PlaySync blocks this method until the sound finishes, so the popup
                        ' appears only after the ring tone ends.
                        Dim MyStream As IO.Stream = My.Resources.RingIn   'ResourceからStreamを取得   
                        Dim Sound As New System.Media.SoundPlayer(MyStream)    'SoundPlayerオブジェクト生成   
                        Sound.PlaySync()      'サウンド再生   
                        Sound.Dispose()       'リソース解放   
                    End If

                    CallerNumber()
                    Trace(":通知番号(From)：" + From_NO + "【" + From_User_Name + "】")
                    ' From here on the line counts as busy, so any further INVITE gets 486 until a
                    ' CANCEL or BYE clears From_TelNo.
                    From_TelNo = From_NO
                    SW_486 = 0
                End If
            ElseIf Recv_String_Data.Contains("CANCEL sip") Then
                REGI_Recv_Data = Recv_String_Data
                ' CANCEL_200OK builds its reply from SaveCANCEL, so SaveCANCEL has to be set
                ' before that call.
                SaveCANCEL = REGI_Recv_Data
                CANCEL_200OK()
                Trace(":通話終了:")
                From_TelNo = String.Empty
            ElseIf Recv_String_Data.Contains("BYE sip") Then
                REGI_Recv_Data = Recv_String_Data
                ' BYE_200OK reads ByeCANCEL, so it is stored before the call.
                ByeCANCEL = REGI_Recv_Data
                BYE_200OK()
                Trace(":通話終了:")
                From_TelNo = String.Empty
            ElseIf Recv_String_Data.Contains("ACK sip") Then
                ' An ACK is acted on only after a busy reply; other ACKs pass without effect.
                If SW_486 = 1 Then
                    Trace(":通話中の為に受信出来ません。:")
                    FrmMain.Lab_Status.Text = "通話中の為に受信出来ません。"
                    FrmMain.Lab_Status.ForeColor = Color.Red
                    FrmMain.Lab_Status.Visible = True

                    BusyHere()
                End If
            Else
                ' Any message that is not INVITE, CANCEL, BYE or ACK is logged in full and
                ' terminates the process.
                Console.WriteLine("＊＊＊＊＊　＜＜想定外の受信データです。このデータの処理ロジックを追加すべし[UDP_Socket_Waiting]！！！！！＞＞　＊＊＊＊＊")
                REGI_Recv_Data = Recv_String_Data
                FirstRecGet(Recv_String_Data, FirstRec)
                Trace("<---- 想定外: " & FirstRec)
                Console.WriteLine(Recv_String_Data)
                Trace("***** : 電話番号受信 想定外")
                MsgBox("想定外の受信データです。" & vbCrLf & _
                       "このデータの処理ロジックを追加すべし！-03。", _
                       MsgBoxStyle.Critical, _
                       "CTI_Agent:ロジック追加[UDP_Socket_Waiting]")
                Application.DoEvents()
                sw.Close()
                sw.Dispose()
                FrmMain.NotifyIcon1.Visible = False
                End
            End If
        End While
        RestartSW = 2
    End Sub

    ''' <summary>
    ''' Unregisters the extension. It stops the waiting loop, sends a REGISTER with Expires: 0, and
    ''' answers a 401 challenge with an authenticated one. RestartSW ends at 3 whatever the replies
    ''' were.
    ''' </summary>
    Public Sub UDP_Socket_Exit()

        INVITE_SW = 1
        '--------------------------------------------------------'
        ' 3: UDP Client Request(send)
        '--------------------------------------------------------'
        SendRegisterExit()
        '--------------------------------------------------------'
        ' 4: UDP Client Reply(recv)
        '--------------------------------------------------------'
        Recv_String_Data = String.Empty
        Waiting()

        ' Only the 401 path is followed. Any other first reply skips straight to RestartSW = 3.
        If Recv_String_Data.Contains("401 Unauthorized") Then
            ' The challenge goes into SaveREGI_Data2 because RE_SendRegisterExit copies it from
            ' there into REGI_Recv_Data before computing the digest.
            SaveREGI_Data2 = Recv_String_Data
            FirstRecGet(Recv_String_Data, FirstRec)
            Trace("<-10-- Status: " & FirstRec)
            If Debug_SW = 1 Then
                Console.WriteLine(Recv_String_Data)
            End If

            LogText_SW = 1

            RE_SendRegisterExit()
            '--------------------------------------------------------'
            ' 4: UDP Client Reply(recv)
            '--------------------------------------------------------'
            Recv_String_Data = String.Empty
            Waiting()

            If Recv_String_Data.Contains("200 OK") Then
                REGI_Recv_Data = Recv_String_Data
                FirstRecGet(Recv_String_Data, FirstRec)
                Trace("<-12-- Status: " & FirstRec)
                If Debug_SW = 1 Then
                    Console.WriteLine(Recv_String_Data)
                End If

                LogText_SW = 1
                ' A 200 OK confirms the logout, which is logged and shown in blue on the status
                ' label.
                Trace("***** : 電話番号受信終了" + vbCrLf)
                FrmMain.Lab_Status.Text = "受信終了-【ログアウト】　　　　"
                FrmMain.Lab_Status.ForeColor = Color.Blue
            End If
        End If
        RestartSW = 3
    End Sub

    ''' <summary>
    ''' Polls Recv_String_Data every 100 ms and calls DoEvents, so window messages, and any handlers
    ''' they trigger, run while it waits. It returns at the first check that finds the mailbox
    ''' non-empty. A reply stored 250 ms after entry is seen at the third check, around 300 ms.
    ''' There is no timeout.
    ''' </summary>
    Public Sub Waiting()
        Dim Wait_SW As Integer
        Wait_SW = 0
        While Wait_SW = 0
            Threading.Thread.Sleep(100)
            Application.DoEvents()

            If Recv_String_Data <> String.Empty Then
                Wait_SW = 1
            End If
        End While
    End Sub

    Public Function CIntErrZero(ByVal data_str As String) As Integer
        Try
            ' Returns 0 for any value Int32.Parse rejects: "5060" gives 5060, while "" or "abc"
            ' give 0.
            CIntErrZero = Int32.Parse(data_str)
        Catch ex As Exception
            CIntErrZero = 0
        End Try
    End Function

    ''' <summary>
    ''' Builds and sends the first, unauthenticated REGISTER with Expires 3600 and the current
    ''' CSeqREGISTER. The text is kept in SaveREGI_Data1 as the template for SendRegisterExit.
    ''' </summary>
    Public Sub SendRegister()
        Dim Send_Data As String
        Dim FromTag As String
        Dim CallID As String
        Dim S_SendTo As Byte()
        Dim Message As String

        ' The tag and Call-ID are a fixed prefix followed by time-based digits. At Unix time 1000,
        ' the tag ends in "-1000" and the Call-ID ends in "500" before "@" and the host address,
        ' because of the integer division by 2.
        FromTag = "05f3-86-ef-d3-" & GetUnixTime(DateTime.Now).ToString()
        CallID = "351fc98efdff" & (GetUnixTime(DateTime.Now) \ 2).ToString()

        SendMess1 = "REGISTER sip:" & CTI_Server_IP & " SIP/2.0" & vbCrLf
        SendMess1 = SendMess1 & "Via: SIP/2.0/UDP " & CTI_HostIPAdress & ":" & CTI_My_Port & vbCrLf
        SendMess1 = SendMess1 & "Max-Forwards: 70" & vbCrLf
        SendMess1 = SendMess1 & "From: <sip:" & CTI_My_No & "@" & CTI_Server_IP & ">;tag=" & FromTag & vbCrLf
        SendMess1 = SendMess1 & "To: <sip:" & CTI_My_No & "@" & CTI_Server_IP & ">" & vbCrLf
        SendMess1 = SendMess1 & "Call-ID: " & CallID & "@" & CTI_HostIPAdress & vbCrLf
        SendMess2 = "CSeq: " & CSeqREGISTER.ToString() & " REGISTER" & vbCrLf
        SendMess3 = "Expires: 3600" & vbCrLf
        SendMess3 = SendMess3 & "Allow: PRACK, INVITE, ACK, BYE, CANCEL, UPDATE, NOTIFY, REFER, MESSAGE, OPTIONS" & vbCrLf
        SendMess3 = SendMess3 & "Contact: sip:" & CTI_My_No & "@" & CTI_HostIPAdress & ":" & CTI_My_Port & vbCrLf
        SendMess3 = SendMess3 & "Content-Length: 0" & vbCrLf
        ' Adds two more CRLF pairs after Content-Length, so the message ends with blank lines.
        SendMess3 = SendMess3 & vbCrLf & vbCrLf
        Message = SendMess1 & SendMess2 & SendMess3
        Send_Data = Message
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        ' LogText_SW is 0 from just before the send until logging ends, so DataArrival cannot
        ' publish the reply before this method finishes.
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        SaveREGI_Data1 = Send_Data
        FirstRecGet(Send_Data, FirstRec)
        Trace("--1--> Request: " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub

    Public Sub Trace(ByVal LogText As String)
        Try
            ' The hh specifier is the 12-hour hour without an AM/PM marker, so 01:05 and 13:05
            ' both print as 01:05. Any exception, for example when sw has not been created yet, is
            ' reported on the console instead.
            Console.WriteLine("[" + String.Format("{0:yy/MM/dd hh:mm:ss.fff}", DateTime.Now) + "] " + LogText)
            sw.Flush()
        Catch ex As Exception
            Console.WriteLine("Error: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Converts a local time to whole seconds since the Unix epoch. CLng rounds to the nearest
    ''' second, so 1000.6 elapsed seconds gives 1001.
    ''' </summary>
    Private Function GetUnixTime(ByVal targetTime As DateTime) As Long
        ' UnixTimeのスタート時刻を定義
        Dim unixStartTime As New DateTime(1970, 1, 1, 0, 0, 0, 0)

        ' 協定世界時(UTC)に変換
        targetTime = targetTime.ToUniversalTime()

        ' The epoch value has no Kind set, and DateTime subtraction ignores Kind, so after the UTC
        ' conversion the difference counts from midnight UTC.
        Return CLng((targetTime - unixStartTime).TotalSeconds)
    End Function
    ''' <summary>
    ''' Builds the authenticated REGISTER from the 401 challenge in REGI_Recv_Data. It copies Via,
    ''' From, To, Call-ID and Expires, writes the next CSeq, and assembles an Authorization header
    ''' from the challenge's realm, nonce, opaque, qop and algorithm plus the digest from
    ''' SetResponse.
    ''' </summary>
    Public Sub RE_SendRegister()
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        Dim MesNo As Integer
        Dim CNonce As String
        Dim MessTmp1 As String
        Dim MessResponse As String
        Dim WORD_REALM() As String
        Dim AuthTextRead(10) As String

        MessResponse = String.Empty
        ' The digest is computed before the header loop, from the same REGI_Recv_Data the loop
        ' reads.
        SetResponse(MessResponse)
        CNonce = "0a4f1130"

        ' After the first REGISTER with CSeq 1, this request carries CSeq 2.
        CSeqREGISTER = CSeqREGISTER + 1

        Send_Data = "REGISTER sip:" & CTI_Server_IP & " SIP/2.0" & vbCrLf

        Dim r2 As New StringReader(REGI_Recv_Data)
        While r2.Peek() > -1
            SendMess1 = r2.ReadLine
            ' "Via: S" matches the server's Via lines; each one is copied, followed by a
            ' Max-Forwards line.
            If Mid(SendMess1, 1, 6) = "Via: S" Then
                Send_Data = Send_Data & SendMess1 & vbCrLf
                Send_Data = Send_Data & "Max-Forwards: 70" & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "From: " Then
                Send_Data = Send_Data & SendMess1 & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "To: <s" Then
                ' Cuts the To line after its last ">", dropping any tag the server added. "To:
                ' <sip:100@srv>;tag=x" becomes "To: <sip:100@srv>".
                Send_Data = Send_Data & Mid(SendMess1, 1, (SendMess1.LastIndexOf(">") + 1)) & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "Call-I" Then
                Send_Data = Send_Data & SendMess1 & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "CSeq: " Then
                Send_Data = Send_Data & "CSeq: " & CSeqREGISTER.ToString() & " REGISTER" & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "Expire" Then
                Send_Data = Send_Data & SendMess1 & vbCrLf
                Send_Data = Send_Data & "Allow: PRACK, INVITE, ACK, BYE, CANCEL, UPDATE, NOTIFY, REFER, MESSAGE, OPTIONS" & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "WWW-Au" Then
                'WWW-Authenticate: Digest realm="sip.sotenet.ne.jp", nonce="64d7177c294f1b660a54e51c43dfd09a", opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b", algorithm=MD5, qop="auth"
                SendMess1 = Replace(SendMess1, "WWW-Authenticate:", "")
                SendMess1 = Trim(Replace(Trim(SendMess1), "Digest", ""))
                'realm="sip.sotenet.ne.jp, nonce="64d7177c294f1b660a54e51c43dfd09a, opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b, algorithm=MD5, qop="auth"
                WORD_REALM = SendMess1.Split(","c)
                'realm="sip.sotenet.ne.jp
                'nonce="64d7177c294f1b660a54e51c43dfd09a
                'opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b
                'algorithm=MD5
                'qop="auth"

                MessTmp1 = "Authorization: Digest username=" & """" & CTI_SIP_UserID & """" & ","
                ' Slots 0 to 9 of AuthTextRead hold the header parameters in a fixed output order,
                ' whatever order the challenge uses.
                AuthTextRead(0) = MessTmp1
                For i = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("realm") Then
                        AuthTextRead(1) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next

                For i = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("nonce") Then
                        AuthTextRead(2) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next

                'oqaqueにはダミーデータを入れても通る
                AuthTextRead(3) = "nop"
                For i = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("opaque") Then
                        AuthTextRead(3) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next
                If AuthTextRead(3) = "nop" Then
                    AuthTextRead(3) = "opaque=" & """" & """" & ","
                End If

                ' Entries 4 to 6 are filled only when the challenge carries qop. Otherwise they
                ' stay Nothing, which adds nothing when the entries are joined.
                For i = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("qop") Then
                        AuthTextRead(4) = Trim(WORD_REALM(i).Replace("""", "")) & ","
                        AuthTextRead(5) = "nc=00000001,"
                        AuthTextRead(6) = "cnonce=" & """" & CNonce & """" & ","
                        Exit For
                    End If
                Next
                ' uri and response are filled whether or not the challenge had them, and uri has
                ' to match the URI hashed in SetResponse.
                AuthTextRead(7) = "uri=" & """" & "sip:" & CTI_Server_IP & """" & ","
                AuthTextRead(8) = "response=" & """" & MessResponse & """" & ","
                For i = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("alg") Then
                        AuthTextRead(9) = WORD_REALM(i)
                        Exit For
                    End If
                Next
            End If
        End While
        r2.Close()
        ' Joins slots 0 to 9 in order, and an empty slot adds nothing. With qop, the result reads
        ' like: Authorization: Digest username="u", realm="r", nonce="n",
        ' opaque="o",qop=auth,nc=00000001,cnonce="0a4f1130",uri="sip:srv",response="h",
        ' algorithm=MD5.
        For MesNo = 0 To 9
            Send_Data = Send_Data & AuthTextRead(MesNo)
        Next
        Send_Data = Send_Data & vbCrLf
        ' The Contact uses the local address and port, so the server registers this socket as the
        ' target for incoming calls.
        Send_Data = Send_Data & "Contact: sip:" & CTI_My_No & "@" & CTI_HostIPAdress & ":" & CTI_My_Port & vbCrLf
        Send_Data = Send_Data & "Content-Length: 0" & vbCrLf
        Send_Data = Send_Data & vbCrLf & vbCrLf

        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        SaveREGI_Data2 = Send_Data
        FirstRecGet(Send_Data, FirstRec)
        Trace("--3--> Request: " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub
    ''' <summary>
    ''' Computes the digest response from the WWW-Authenticate line in REGI_Recv_Data. The nonce
    ''' count, cnonce, method and uri used here must equal the nc, cnonce and uri that
    ''' RE_SendRegister and RE_SendRegisterExit write into the Authorization header, because the
    ''' server recomputes the hash from those header values. A missing realm or nonce stays an
    ''' empty string and is still hashed; without qop, nc and cnonce stay out of the hash.
    ''' </summary>
    Public Sub SetResponse(ByRef MessResponse As String)
        Dim MessTmp As String
        Dim MessHash1 As String
        Dim MessHash2 As String
        Dim MessNonce As String
        Dim MESS_REALM As String
        Dim MESS_Login As String
        Dim MessQop As String
        Dim MessNonceCount = "00000001"                     ' nc=00000001 :再登録の回数, 第1回：00000001 ,第2回：00000002
        Dim Cnonce = "0a4f1130"                             ' cnonce="0a4f1130" :適当で良い。(５～６の単語を並べたもの)
        MessNonce = ""
        MESS_REALM = ""
        MessQop = ""

        Dim r2 As New StringReader(REGI_Recv_Data)
        Dim WORD_REALM() As String

        While r2.Peek() > -1
            MessTmp = r2.ReadLine

            If Mid(MessTmp, 1, 8) = "WWW-Auth" Then
                ' 1: 401 Unauthorized を受信
                'WWW-Authenticate: Digest realm="sip.sotenet.ne.jp", nonce="64d7177c294f1b660a54e51c43dfd09a", opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b", algorithm=MD5, qop="auth"
                MessTmp = Replace(MessTmp, "WWW-Authenticate:", "")
                MessTmp = Trim(Replace(Trim(MessTmp), "Digest", ""))
                WORD_REALM = MessTmp.Split(","c)
                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    ' A realm parameter such as realm="r" loses its quotes and its "realm="
                    ' prefix, leaving r.
                    If Mid(Trim(WORD_REALM(i)), 1, 5) = "realm" Then
                        MESS_REALM = WORD_REALM(i).Replace("""", "")
                        MESS_REALM = Trim(MESS_REALM.Replace("realm=", ""))
                        Exit For
                    End If
                Next

                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("nonce") Then
                        ' Keeps everything after the first "=" and removes the quotes, so
                        ' nonce="abc" gives abc.
                        MessNonce = WORD_REALM(i).Substring(WORD_REALM(i).IndexOf("=") + 1)
                        MessNonce = Trim(MessNonce.Replace("""", ""))
                        Exit For
                    End If
                Next

                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("qop=") Then
                        ' qop="auth" gives auth. An empty MessQop later selects the shorter hash
                        ' form.
                        MessQop = WORD_REALM(i).Substring(WORD_REALM(i).IndexOf("=") + 1)
                        MessQop = MessQop.Replace("""", "")
                        Exit For
                    End If
                Next
            End If
        End While
        r2.Close()

        'H1 =MD5( user:realm:password)
        MESS_Login = "sip:" & CTI_Server_IP
        ' Both parts are hashed through CalculateMD5Hash, so each is a 32-character lowercase hex
        ' string before the final hash.
        MessTmp = CTI_SIP_UserID & ":" & MESS_REALM & ":" & CTI_SIP_Password
        MessHash1 = CalculateMD5Hash(MessTmp)

        'H2 =MD5( req-method:req-uri)
        MessTmp = "REGISTER:" & MESS_Login
        MessHash2 = CalculateMD5Hash(MessTmp)

        'Response =MD5(H1:nonce:nc:cnonce:qop:H2), without qop MD5(H1:nonce:H2)
        MessTmp = MessHash1 & ":" & MessNonce & ":" & MessNonceCount & ":" & Cnonce & ":" & MessQop & ":" & MessHash2
        If MessQop = "" Then MessTmp = MessHash1 & ":" & MessNonce & ":" & MessHash2
        MessResponse = CalculateMD5Hash(MessTmp)
    End Sub
    ''' <summary>
    ''' Hashes the ASCII bytes of input and returns the 16-byte digest as 32 lowercase hex digits.
    ''' Characters outside ASCII are encoded as "?" before hashing.
    ''' </summary>
    Public Function CalculateMD5Hash(ByRef input As String) As String
        ' MD5オブジェクトを生成
        Dim md5Hasher As MD5 = MD5.Create()

        ' 文字列をbyte型配列に変換する
        Dim inputBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(input)

        ' 文字列のハッシュ値を計算
        Dim hash As Byte() = md5Hasher.ComputeHash(inputBytes)

        ' 結果を文字列に変換する
        Dim sb As New StringBuilder
        For i As Integer = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("x2"))
        Next

        Return sb.ToString()
    End Function
    Private Sub SocketUDPCtrl1_Error(sender As Object, err_msg As String) Handles SocketUDPCtrl1.[Error]
        ' Socket errors are only logged and do not stop any waiting loop.
        Trace("<---- Error: " & err_msg)
    End Sub

    ''' <summary>
    ''' Returns the text before the first line break. An empty input gives Nothing, which adds
    ''' nothing to the trace line.
    ''' </summary>
    Private Sub FirstRecGet(ByVal In_Rec As String, ByRef Out_Rec As String)
        Dim rr2 As New StringReader(In_Rec)

        Out_Rec = rr2.ReadLine
        rr2.Close()
    End Sub
    ''' <summary>
    ''' The CSeq line of a request, which each response to it repeats.
    ''' </summary>
    Private Function CSeqGet(ByVal In_Rec As String) As String
        ' Multiline makes ^ match at the start of each line, and [^\r\n]* stops before the CR, so
        ' the result is a line such as "CSeq: 102 INVITE". If there is no CSeq line, the result is
        ' an empty string.
        Return RegularExpressions.Regex.Match(In_Rec, "^CSeq:[^\r\n]*", RegularExpressions.RegexOptions.Multiline).Value
    End Function
    ''' <summary>
    ''' Waits in 100 ms steps until LogText_SW is 1, so a reply is not published while a send is
    ''' still being logged. It then clears REGI_Recv_Data and decodes the bytes as Shift_JIS into
    ''' Recv_String_Data, which releases Waiting.
    ''' </summary>
    Private Sub SocketUDPCtrl1_DataArrival(ByVal sender As Object, ByVal recv_data() As Byte, ByVal recv_bytes As Integer) _
        Handles SocketUDPCtrl1.DataArrival
        Dim Wait_SW As Integer
        Wait_SW = 0
        While Wait_SW = 0
            Threading.Thread.Sleep(100)

            If LogText_SW = 1 Then
                Wait_SW = 1
            End If
        End While
        REGI_Recv_Data = String.Empty
        Recv_String_Data = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(recv_data)
    End Sub
    ''' <summary>
    ''' When PopupWin_SW is 1, the taskbar popup is shown from a new background thread that marshals
    ''' onto the notifier. Otherwise SetValue_N runs directly on the calling thread.
    ''' </summary>
    Public Sub CallerNumber()
        If PopupWin_SW = 1 Then
            If Not Thread Is Nothing AndAlso Thread.ThreadState <> ThreadState.Stopped Then
                Thread.Abort()
                Thread = Nothing
            End If

            ' As a background thread it does not keep the process alive, and any previous popup
            ' thread has been aborted above.
            Thread = New Thread(New ThreadStart(AddressOf DoWork_1)) With {.Priority = ThreadPriority.Highest, .IsBackground = True, .Name = "CallerNumber1"}
            Thread.Start()
        Else
            SetValue_N()
        End If
    End Sub
    Private Delegate Sub CallDelegate()

    ''' <summary>
    ''' Invoke runs SetValue_1 on the notifier's owning thread, and the worker waits until it
    ''' returns.
    ''' </summary>
    Public Sub DoWork_1()
        Dim objCall As New CallDelegate(AddressOf SetValue_1)
        TaskbarNotifier1.Invoke(objCall)
    End Sub
    Public Sub SetValue_1()
        Dim DISP_TIME As Integer
        Dim DISP_USERNAME As String

        ' The display time in seconds is multiplied by 1000, so "5" gives 5000. SetValue_N passes
        ' the value unscaled.
        DISP_TIME = CInt(GetData_DispTime) * 1000

        DISP_USERNAME = UserName()
        ' "who" from UserName means no name is listed, which gives the green title and the
        ' unknown-caller icon.
        If DISP_USERNAME = "who" Then
            From_User_Name = "発信者 不明"
            TaskbarNotifier1.NormalTitleColor = Color.Green
            TaskbarNotifier1.Show(From_User_Name, SplitTelNumber(From_NO, "-"), 200, DISP_TIME, 300, My.Resources.who)
        Else
            From_User_Name = DISP_USERNAME
            TaskbarNotifier1.NormalTitleColor = Color.BlueViolet
            TaskbarNotifier1.Show(From_User_Name, SplitTelNumber(From_NO, "-"), 200, DISP_TIME, 300, My.Resources.man)
        End If
    End Sub

    Public Sub DoWork_N()
        Dim objCall As New CallDelegate(AddressOf SetValue_N)
        ' Marshals SetValue_N onto the thread of whichever form is active at that moment.
        Form.ActiveForm.Invoke(objCall)
    End Sub
    Public Sub SetValue_N()
        Dim DISP_TIME As Integer
        Dim DISP_USERNAME As String

        ' Unlike SetValue_1, the value goes to PopupNotifier1 without the factor of 1000.
        DISP_TIME = CInt(GetData_DispTime)
        DISP_USERNAME = UserName()

        If DISP_USERNAME = "who" Then
            From_User_Name = "発信者 不明"
            PopupNotifier1.TitleColor = Color.Green
            PopupNotifier1.Popup(From_User_Name, SplitTelNumber(From_NO, "-"), DISP_TIME, My.Resources.who)
        Else
            From_User_Name = DISP_USERNAME
            PopupNotifier1.TitleColor = Color.BlueViolet
            PopupNotifier1.Popup(From_User_Name, SplitTelNumber(From_NO, "-"), DISP_TIME, My.Resources.man)
        End If
    End Sub

    ''' <summary>
    ''' Adds separators to a number according to its prefix. A ten-digit number starting with 0 is
    ''' matched against the prefix lists, and an eleven-digit 0X0 number is split 3-4-4, or 4-3-4
    ''' for 0800. A number of any other shape comes back unchanged.
    ''' </summary>
    Public Function SplitTelNumber(ByVal TelNo As String, Optional ByVal Delimiter As String = "-") As String
        '****************************************************************
        'テレフォン・ナンバー・プランに基づき区切り子（ - 等）を挿入する
        '****************************************************************

        ' 電話番号がない場合は空文字を返す
        If (TelNo.Length = 0) Then
            Return ""
        End If

        ' 大規模ユーザーには区切り子を入れず
        '10桁以外の場合はそのまま
        SplitTelNumber = Nothing

        If TelNo Like "0#########" Then
            ' InStr finds the digits at positions 2 to 4 inside the space-separated list.
            ' "0120123456" becomes "0120-123456".
            If InStr(1, "120 570 990", Mid(TelNo, 2, 3)) > 0 Then
                '         市　内　局　番             加　入　者　番　号
                SplitTelNumber = Mid(TelNo, 1, 4) & Delimiter & Mid(TelNo, 5, 6)
            ElseIf InStr(1, "1267 1372 1374 1377 1392 1397 1398 1456 1457 1466 1547 1558 1564 1586 1587 1632 1634 1635 1648 1654 1655 1656 1658 4992 4994 4996 4998 5769 5979 7468 8387 8388 8396 8477 8512 8514 9496 9802 9912 9913 9969", Mid(TelNo, 2, 4)) > 0 Then
                SplitTelNumber = Mid(TelNo, 1, 5) & Delimiter & Mid(TelNo, 6, 1) _
                                                & Delimiter & Mid(TelNo, 7, 4)

                Exit Function
            ElseIf InStr(1, "123 124 125 126 133 134 135 136 137 138 139 142 143 144 145 146 152 153 154 155 156 157 158 162 163 164 165 166 167 172 173 174 175 176 178 179 182 183 184 185 186 187 191 192 193 194 195 197 198 220 223 224 225 226 228 229 233 234 235 237 238 240 241 242 243 244 246 247 248 250 254 255 256 257 258 259 260 261 263 264 265 266 267 268 269 270 274 276 277 278 279 280 282 283 284 285 287 288 289 291 293 294 295 296 297 299 422 428 436 438 439 460 463 465 466 467 470 475 476 478 479 480 493 494 495 531 532 533 536 537 538 539 544 545 547 548 550 551 553 554 555 556 557 558 561 562 563 564 565 566 567 568 569 572 573 574 575 576 577 578 581 584 585 586 587 594 595 596 597 598 599 721 725 735 736 737 738 739 740 742 743 744 745 746 747 748 749 761 763 765 766 767 768 770 771 772 773 774 776 778 779 790 791 794 795 796 797 798 799 820 823 824 826 827 829 833 834 835 836 837 838 845 846 847 848 852 853 854 855 856 857 858 859 863 865 866 867 868 869 875 877 879 880 883 884 885 887 889 892 893 894 895 896 897 898 920 930 940 942 943 944 946 947 948 949 950 952 954 955 956 957 959 964 965 966 967 968 969 972 973 974 977 978 979 980 982 983 984 985 986 987 993 994 995 996 997", Mid(TelNo, 2, 3)) > 0 Then

                ' "0123456789" takes this branch and becomes "(0123)45-6789".
                SplitTelNumber = "(" & Mid(TelNo, 1, 4) & ")" & Mid(TelNo, 5, 2) _
                                                & Delimiter & Mid(TelNo, 7, 4)
            ElseIf InStr(1, "11 15 17 18 19 22 23 24 25 26 27 28 29 42 43 44 45 46 47 48 49 52 53 54 55 58 59 72 73 75 76 77 78 79 82 83 84 86 87 88 89 92 93 95 96 97 98 99", Mid(TelNo, 2, 2)) > 0 Then

                ' "0112345678" takes this branch and becomes "011-234-5678".
                SplitTelNumber = Mid(TelNo, 1, 3) & Delimiter & Mid(TelNo, 4, 3) _
                                                & Delimiter & Mid(TelNo, 7, 4)
            ElseIf InStr(1, "3 4 6", Mid(TelNo, 2, 1)) > 0 Then

                ' "0312345678" passes the longer lists and becomes "03-1234-5678".
                SplitTelNumber = Mid(TelNo, 1, 2) & Delimiter & Mid(TelNo, 3, 4) _
                                                & Delimiter & Mid(TelNo, 7, 4)
            End If
        ElseIf TelNo Like "0[25789]0########" Then                 '############# UPDATE 20170508 ############
            ' "08001234567" becomes "0800-123-4567". Other eleven-digit numbers, such as
            ' "09012345678", become "090-1234-5678".
            If TelNo Like "0800#######" Then
                SplitTelNumber = Mid(TelNo, 1, 4) & Delimiter & Mid(TelNo, 5, 3) _
                                                & Delimiter & Mid(TelNo, 8, 4)
            Else
                SplitTelNumber = Mid(TelNo, 1, 3) & Delimiter & Mid(TelNo, 4, 4) _
                                                & Delimiter & Mid(TelNo, 8, 4)
            End If

        Else                      '#####   UPDATE 20140119   ########

            ' Anything else, including the placeholder "who", is returned as it is.
            SplitTelNumber = TelNo
        End If
    End Function

    ''' <summary>
    ''' Looks up From_NO in UserName.csv in the startup folder, read as Shift_JIS with quoted fields
    ''' and trimmed spaces. It returns the second column of the first row whose first column equals
    ''' the number, and "who" if the file is absent or no row matches.
    ''' </summary>
    Private Function UserName() As String
        Dim InDataFile As String = Application.StartupPath + "\" + "UserName.csv"

        If File.Exists(InDataFile) Then
            Using tfpar As New Microsoft.VisualBasic.FileIO.TextFieldParser(InDataFile, System.Text.Encoding.GetEncoding("shift_jis"))
                tfpar.TextFieldType = FileIO.FieldType.Delimited
                tfpar.SetDelimiters(",")
                tfpar.HasFieldsEnclosedInQuotes = True
                tfpar.TrimWhiteSpace = True

                Do While tfpar.EndOfData = False
                    Try
                        ' A row that fails to parse, or one with a single field so that strRow(1)
                        ' throws, is caught and skipped.
                        Dim strRow As String() = tfpar.ReadFields()

                        If strRow(0) = From_NO Then
                            Return strRow(1)
                        End If
                    Catch ex As Exception
                    End Try
                Loop
            End Using
            Return "who"
        End If
        Return "who"
    End Function
    ''' <summary>
    ''' Same dispatch as CallerNumber, but for the waiting-call popup, and it uses Thread1 so a
    ''' caller popup in progress is not aborted.
    ''' </summary>
    Public Sub BusyHere()
        If PopupWin_SW = 1 Then
            If Not Thread1 Is Nothing AndAlso Thread1.ThreadState <> ThreadState.Stopped Then
                Thread1.Abort()
                Thread1 = Nothing
            End If

            Thread1 = New Thread(New ThreadStart(AddressOf DoWork1_1)) With {.Priority = ThreadPriority.Highest, .IsBackground = True, .Name = "BusyHere1"}
            Thread1.Start()
        Else
            SetValue1_N()
        End If
    End Sub
    Private Sub DoWork1_1()
        Dim objCall As New CallDelegate(AddressOf SetValue1_1)
        TaskbarNotifier1.Invoke(objCall)
    End Sub
    Public Sub SetValue1_1()
        Dim DISP_TIME As Integer
        Dim DISP_USERNAME As String
        DISP_TIME = CInt(GetData_DispTime) * 1000

        DISP_USERNAME = UserName()
        If DISP_USERNAME = "who" Then
            ' The title is prefixed with "通話待ち; ", which marks a call that arrived while the line
            ' was busy.
            From_User_Name = "通話待ち; 発信者 不明"
            TaskbarNotifier1.NormalTitleColor = Color.Green
            TaskbarNotifier1.Show(From_User_Name, SplitTelNumber(From_NO, "-"), 200, DISP_TIME, 300, My.Resources.who)
        Else
            From_User_Name = "通話待ち; " & DISP_USERNAME
            TaskbarNotifier1.NormalTitleColor = Color.BlueViolet
            TaskbarNotifier1.Show(From_User_Name, SplitTelNumber(From_NO, "-"), 200, DISP_TIME, 300, My.Resources.man)
        End If
    End Sub

    Private Sub DoWork1_N()
        Dim objCall As New CallDelegate(AddressOf SetValue1_N)
        Form.ActiveForm.Invoke(objCall)
    End Sub
    Public Sub SetValue1_N()
        Dim DISP_TIME As Integer
        Dim DISP_USERNAME As String
        DISP_TIME = CInt(GetData_DispTime)

        DISP_USERNAME = UserName()
        If DISP_USERNAME = "who" Then
            From_User_Name = "通話待ち; 発信者 不明"
            ' Both outcomes use the same icon and differ only in the title colour, red for an
            ' unknown caller and black for a listed one.
            PopupNotifier1.TitleColor = Color.Red
            PopupNotifier1.Popup(From_User_Name, SplitTelNumber(From_NO, "-"), DISP_TIME, My.Resources._1)
        Else
            From_User_Name = "通話待ち; " & DISP_USERNAME
            PopupNotifier1.TitleColor = Color.Black
            PopupNotifier1.Popup(From_User_Name, SplitTelNumber(From_NO, "-"), DISP_TIME, My.Resources._1)
        End If
    End Sub

    ''' <summary>
    ''' Builds the 100 Trying for the INVITE held in SaveREGI_Data3. UDP_Socket_Waiting sends it
    ''' first for every INVITE, before any busy reply or popup.
    ''' </summary>
    Private Sub INVITE_100Trying()
        Dim Message As String
        Dim TextReadTmp2 As String
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        ' Every outgoing message increments CSeqREGISTER, including responses whose own CSeq line
        ' is the request's. The number used by the next REGISTER therefore also counts the
        ' responses sent since.
        CSeqREGISTER = CSeqREGISTER + 1

        Message = "SIP/2.0 100 Trying" & vbCrLf
        Dim r2 As New StringReader(SaveREGI_Data3)
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 6) = "INVITE" Then
                Exit While
            End If
        End While
        ' Via, From, To and Call-ID are copied in the order they appear. Copying stops at Call-ID,
        ' so any of these headers that come after it are left out. The request's CSeq line is
        ' written right after To.
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 4) = "Via:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 5) = "From:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 3) = "To:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & CSeqGet(SaveREGI_Data3) & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 8) = "Call-ID:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & "Server:CtiAgent/1.0.0" & vbCrLf
                Message = Message & "Content-Length: 0" & vbCrLf
                Exit While
            End If
        End While
        r2.Close()
        Message = Message & vbCrLf & vbCrLf
        Send_Data = Message
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        ' SaveRE100Trying keeps the text just sent, and Send_486Busy and INVITE_180Ringing
        ' overwrite it the same way.
        SaveRE100Trying = Send_Data
        FirstRecGet(Send_Data, FirstRec)
        Trace("--6--> Status:  " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub



    ''' <summary>
    ''' Answers the CANCEL held in SaveCANCEL with 200 OK, after which UDP_Socket_Waiting treats the
    ''' line as idle.
    ''' </summary>
    Private Sub CANCEL_200OK()
        Dim Message As String
        Dim TextReadTmp2 As String
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        CSeqREGISTER = CSeqREGISTER + 1

        Message = "SIP/2.0 200 OK" & vbCrLf
        ' Echoes Via, From, To and Call-ID of the CANCEL held in SaveCANCEL, then appends its
        ' CSeq line and the fixed Server and Content-Length lines. Unlike the INVITE replies, no
        ' leading request line is skipped, and copying stops at Call-ID.
        Dim r2 As New StringReader(SaveCANCEL)
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 4) = "Via:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 5) = "From:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 3) = "To:" Then
                Message = Message & TextReadTmp2 & vbCrLf

            ElseIf Mid(TextReadTmp2, 1, 8) = "Call-ID:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & CSeqGet(SaveCANCEL) & vbCrLf
                Message = Message & "Server: CtiAgent/1.0.0" & vbCrLf
                Message = Message & "Content-Length: 0" & vbCrLf
                Exit While
            End If
        End While
        r2.Close()
        Message = Message & vbCrLf & vbCrLf
        Send_Data = Message
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        FirstRecGet(Send_Data, FirstRec)
        Trace("--8--> Status:  " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub
    ''' <summary>
    ''' Answers the BYE held in ByeCANCEL with 200 OK, using the same header copying as
    ''' CANCEL_200OK.
    ''' </summary>
    Private Sub BYE_200OK()
        Dim Message As String
        Dim TextReadTmp2 As String
        Dim Send_Data As String
        Dim S_SendTo As Byte()
        CSeqREGISTER = CSeqREGISTER + 1

        Message = "SIP/2.0 200 OK" & vbCrLf
        Dim r2 As New StringReader(ByeCANCEL)
        While r2.Peek() > -1
            TextReadTmp2 = r2.ReadLine
            If Mid(TextReadTmp2, 1, 4) = "Via:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 5) = "From:" Then
                Message = Message & TextReadTmp2 & vbCrLf
            ElseIf Mid(TextReadTmp2, 1, 3) = "To:" Then
                Message = Message & TextReadTmp2 & vbCrLf

            ElseIf Mid(TextReadTmp2, 1, 8) = "Call-ID:" Then
                Message = Message & TextReadTmp2 & vbCrLf
                Message = Message & CSeqGet(ByeCANCEL) & vbCrLf
                Message = Message & "Server: CtiAgent/1.0.0" & vbCrLf
                Message = Message & "Content-Length: 0" & vbCrLf
                Exit While
            End If
        End While
        r2.Close()
        Message = Message & vbCrLf & vbCrLf
        Send_Data = Message
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        FirstRecGet(Send_Data, FirstRec)
        Trace("----> Status:  " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub

    ''' <summary>
    ''' Builds the unregister REGISTER by copying the first REGISTER in SaveREGI_Data1 line by line,
    ''' so SendRegister must have run. The From tag, Call-ID and CSeq are replaced and Expires is
    ''' set to 0.
    ''' </summary>
    Public Sub SendRegisterExit()
        Dim Send_Data As String = ""
        Dim FromTag As String
        Dim CallID As String
        Dim S_SendTo As Byte()

        Dim r2 As New StringReader(SaveREGI_Data1)
        FromTag = "05f3-86-ef-d3-" & GetUnixTime(DateTime.Now).ToString()
        CallID = "351fc98efdff" & (GetUnixTime(DateTime.Now) \ 2).ToString()
        Dim LineNo As Integer

        LineNo = 0
        'SendRegister? 1回目のREGISTERの送信データのDUMP
        While r2.Peek() > -1
            SendMess1 = r2.ReadLine

            If LineNo = 0 Then
                LineNo = 1
            End If

            ' Keeps the From line up to its last ">" and appends a fresh tag, so the old tag is
            ' dropped.
            If Mid(SendMess1, 1, 6) = "From: " Then
                Send_Data = Send_Data & Mid(SendMess1, 1, (SendMess1.LastIndexOf(">") + 1)) _
                          & ";tag=" & FromTag & vbCrLf

            ElseIf Mid(SendMess1, 1, 9) = "Call-ID: " Then
                ' A new Call-ID is built the same way as in SendRegister, from the current time.
                Send_Data = Send_Data & "Call-ID: " & CallID & "@" _
                                      & CTI_HostIPAdress & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "CSeq: " Then
                ' Uses CSeqREGISTER without incrementing it. If two responses were sent after
                ' registration, this carries CSeq 4 and the authenticated retry carries 5.
                Send_Data = Send_Data & "CSeq: " & CSeqREGISTER.ToString() _
                                      & " REGISTER" & vbCrLf
            ElseIf Mid(SendMess1, 1, 6) = "Expire" Then
                Send_Data = Send_Data & "Expires: 0" & vbCrLf
            Else
                ' Every other line, including Via, To, Allow, Contact and the trailing blank
                ' lines, is copied unchanged.
                Send_Data = Send_Data & SendMess1 & vbCrLf
            End If
        End While
        Send_Data = Send_Data & vbCrLf & vbCrLf
        r2.Close()
        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        FirstRecGet(Send_Data, FirstRec)
        Trace("--9--> Request: " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub
    ''' <summary>
    ''' Authenticated counterpart of SendRegisterExit. It builds the REGISTER like RE_SendRegister,
    ''' but from the challenge in SaveREGI_Data2, and writes Expires: 0 and Allow right after the
    ''' CSeq line.
    ''' </summary>
    Public Sub RE_SendRegisterExit()
        Dim Send_Data As String
        Dim Message As String
        Dim Hash_Result As String
        Dim S_SendTo As Byte()
        Dim MesNo As Integer
        Dim CNonce As String
        Dim MesTmp As String
        Dim WORD_REALM() As String
        Dim AuthTextRead(10) As String

        Hash_Result = String.Empty
        ' SetResponse and the loop below both read REGI_Recv_Data, so the stored challenge is
        ' copied there first.
        REGI_Recv_Data = SaveREGI_Data2

        SetResponse(Hash_Result)

        CNonce = "0a4f1130"

        CSeqREGISTER = CSeqREGISTER + 1

        Send_Data = "REGISTER sip:" & CTI_Server_IP & " SIP/2.0" & vbCrLf

        Dim r2 As New StringReader(REGI_Recv_Data)
        While r2.Peek() > -1
            Message = r2.ReadLine
            If Mid(Message, 1, 6) = "Via: S" Then
                Send_Data = Send_Data & Message & vbCrLf
                Send_Data = Send_Data & "Max-Forwards: 70" & vbCrLf
            ElseIf Mid(Message, 1, 6) = "From: " Then
                Send_Data = Send_Data & Message & vbCrLf
            ElseIf Mid(Message, 1, 6) = "To: <s" Then
                Send_Data = Send_Data & Mid(Message, 1, (Message.LastIndexOf(">") + 1)) & vbCrLf
            ElseIf Mid(Message, 1, 6) = "Call-I" Then
                Send_Data = Send_Data & Message & vbCrLf
            ElseIf Mid(Message, 1, 6) = "CSeq: " Then
                Send_Data = Send_Data & "CSeq: " & CSeqREGISTER.ToString() & " REGISTER" & vbCrLf
                ' Expires: 0 follows the new CSeq, so the challenge does not need an Expires line
                ' of its own.
                Send_Data = Send_Data & "Expires: 0" & vbCrLf
                Send_Data = Send_Data & "Allow: PRACK, INVITE, ACK, BYE, CANCEL, UPDATE, NOTIFY, REFER, MESSAGE, OPTIONS" & vbCrLf
            ElseIf Mid(Message, 1, 6) = "WWW-Au" Then
                'WWW-Authenticate: Digest realm="sip.sotenet.ne.jp", nonce="64d7177c294f1b660a54e51c43dfd09a", opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b", algorithm=MD5, qop="auth"
                Message = Replace(Message, "WWW-Authenticate:", "")
                Message = Trim(Replace(Trim(Message), "Digest", ""))
                'realm="sip.sotenet.ne.jp, nonce="64d7177c294f1b660a54e51c43dfd09a, opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b, algorithm=MD5, qop="auth"
                WORD_REALM = Message.Split(","c)
                'realm="sip.sotenet.ne.jp
                'nonce="64d7177c294f1b660a54e51c43dfd09a
                'opaque="dd8ea06d4a110ea69f0aa08bc0d34a0b
                'algorithm=MD5
                'qop="auth"

                MesTmp = "Authorization: Digest username=" & """" & CTI_SIP_UserID & """" & ","
                AuthTextRead(0) = MesTmp
                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("realm") Then
                        AuthTextRead(1) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next

                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("nonce") Then
                        AuthTextRead(2) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next

                'oqaqueにはダミーデータを入れても通る
                AuthTextRead(3) = "nop"
                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("opaque") Then
                        AuthTextRead(3) = WORD_REALM(i) & ","
                        Exit For
                    End If
                Next
                If AuthTextRead(3) = "nop" Then
                    AuthTextRead(3) = "opaque=" & """" & """" & ","
                End If

                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("qop") Then
                        AuthTextRead(4) = Trim(WORD_REALM(i).Replace("""", "")) & ","
                        AuthTextRead(5) = "nc=00000001,"
                        AuthTextRead(6) = "cnonce=" & """" & CNonce & """" & ","
                        Exit For
                    End If
                Next
                AuthTextRead(7) = "uri=" & """" & "sip:" & CTI_Server_IP & """" & ","
                AuthTextRead(8) = "response=" & """" & Hash_Result & """" & ","
                For i As Integer = 0 To (WORD_REALM.Length - 1)
                    If WORD_REALM(i).Contains("alg") Then
                        AuthTextRead(9) = WORD_REALM(i)
                        Exit For
                    End If
                Next
            End If
        End While
        r2.Close()
        For MesNo = 0 To 9
            Send_Data = Send_Data & AuthTextRead(MesNo)
        Next
        Send_Data = Send_Data & vbCrLf
        Send_Data = Send_Data & "Contact: sip:" & CTI_My_No & "@" & CTI_HostIPAdress & ":" & CTI_My_Port & vbCrLf
        Send_Data = Send_Data & "Content-Length: 0" & vbCrLf
        Send_Data = Send_Data & vbCrLf & vbCrLf

        S_SendTo = System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(Send_Data)
        LogText_SW = 0
        SocketUDPCtrl1.SendDataTo(S_SendTo)
        FirstRecGet(Send_Data, FirstRec)
        Trace("--11-> Request: " & FirstRec)
        If Debug_SW = 1 Then
            Console.WriteLine(Send_Data)
        End If
        LogText_SW = 1
    End Sub

End Module
