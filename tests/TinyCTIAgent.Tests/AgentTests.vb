''' <summary>
''' The program's main window loaded in this process, from a CTIAgent.ini beside the test host,
''' with the gateway stand-in as its peer.
''' </summary>
Public Class AgentFixture
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so the gateway is already up, and has
    ''' printed its ready line, before the settings files are written or the window is loaded.
    ''' </summary>
    Public ReadOnly Gateway As New GatewayProcess()
    Public ReadOnly Main As FrmMain

    Public Sub New()
        ' StartupPath is read through the UI thread like every other touch of the program in this
        ' fixture; the two files below go into that folder before the main form is first created.
        Dim startup As String = Ui.Get(Function() Application.StartupPath)
        File.WriteAllText(Path.Combine(startup, "CTIAgent.ini"), Settings("25160"), Encoding.GetEncoding("Shift_JIS"))
        ' One known caller: the incoming-call tests expect this number to be logged with its name,
        ' while any other number gets the unknown-caller text.
        File.WriteAllText(Path.Combine(startup, "UserName.csv"), "0312345678,山田太郎" & vbCrLf, Encoding.GetEncoding("Shift_JIS"))
        ' The default instance is created inside Ui.Get, so the form and its handle belong to the
        ' pumping UI thread; every later use of Main goes through Ui.Run or Ui.Get.
        Main = Ui.Get(Function() Global.Tiny_CTI_Agent.My.MyProject.Forms.FrmMain)
        ' Both steps run in one synchronous Invoke, so the constructor returns only after
        ' CTI_Agent_Start has returned on the UI thread.
        Ui.Run(Sub()
                   Main.Show()
                   CTI_Agent_Start()
               End Sub)
    End Sub

    ''' <summary>
    ''' The window is hidden, so that the program's own windows are the only ones of that title.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is hidden before the gateway is killed and waited for.
        Ui.Run(Sub() Main.Hide())
        Gateway.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one AgentFixture for the collection and passes that same instance to every class
''' marked Collection("Agent"); with parallelization off for the assembly, these tests run one at a
''' time against the program's shared globals.
''' </summary>
<CollectionDefinition("Agent")>
Public Class AgentCollection
    Implements ICollectionFixture(Of AgentFixture)
End Class

''' <summary>
''' Tests here change module-level globals such as Debug_SW, RestartSW and
''' SocketUDPCtrl1.RemotePort, so each test puts back what it changes, in Finally blocks where a
''' throw could skip the reset.
''' </summary>
<Collection("Agent")>
Public Class AgentTests
    Private ReadOnly Gateway As GatewayProcess
    Private ReadOnly Main As FrmMain

    ''' <summary>
    ''' xUnit runs this constructor once per test, so Show puts the window back on screen for every
    ''' test, whatever the test before left.
    ''' </summary>
    Public Sub New(ByVal fixture As AgentFixture)
        Gateway = fixture.Gateway
        Main = fixture.Main
        Ui.Run(Sub() Main.Show())
    End Sub

    ''' <summary>
    ''' FileShare.ReadWrite lets the file be read while the program still holds it open for writing;
    ''' each call rereads the whole file, so WaitUntil can poll it for new lines.
    ''' </summary>
    Private Shared Function Log() As String
        Using s As New FileStream("LogFile.txt", FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(s, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Windows are matched by type name, and only visible ones count, so tests compare a count
    ''' taken before an action with one taken after it.
    ''' </summary>
    Private Shared Function Popups() As Form()
        Return Ui.Get(Function() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "PopupWindow" AndAlso f.Visible).ToArray())
    End Function

    ''' <summary>
    ''' Registers and starts the receive loop on a thread of its own, as Start_Phase does.
    ''' </summary>
    Private Function StartReceiving() As Thread
        ' Gateway output accumulates over the whole collection, so the wait asks for one more "201
        ' registered" than already printed: with two printed, it waits for a third.
        Dim registered As Integer = Gateway.Count("201 registered")
        Ui.Run(AddressOf UDP_Socket_Init)
        Assert.True(Gateway.WaitFor("201 registered", registered + 1))
        ' A background thread cannot keep the test process alive; callers abort it in Finally.
        Dim waiting As New Thread(AddressOf UDP_Socket_Waiting) With {.IsBackground = True}
        waiting.Start()
        ' Callers send calls only after INVITE_SW reads 0 on this loop.
        Assert.True(WaitUntil(Function() INVITE_SW = 0))
        Return waiting
    End Function

    ''' <summary>
    ''' Counting first keeps a reply printed for an earlier call from passing for this one; the
    ''' failure message names the command and the reply it lacked.
    ''' </summary>
    Private Sub Ring(ByVal command As String, ByVal answer As String)
        Dim before As Integer = Gateway.Count(answer)
        Gateway.Send(command)
        Assert.True(Gateway.WaitFor(answer, before + 1), command & " got no " & answer)
    End Sub

    <Fact>
    Public Sub Options_FollowTheRadioButtonsAndTheDisplayTimeBox()
        ' The "yes" radio buttons are clicked, and the three globals are expected to read 1.
        Ui.Run(Sub()
                   Main.Debug_y.PerformClick()
                   Main.Sound_Y.PerformClick()
                   Main.PopupWin_1.PerformClick()
               End Sub)
        Assert.Equal({1, 1, 1}, {Debug_SW, SoundSW, PopupWin_SW})
        Ui.Run(Sub()
                   Main.Debug_n.PerformClick()
                   Main.Sound_N.PerformClick()
                   Main.PopupWin_n.PerformClick()
                   ' The start button is hidden and a display time with a trailing space is typed;
                   ' the assertion below expects the text change to make the button visible again.
                   Main.CTI_Start_cmd.Visible = False
                   Main.Get_Data_Disp_Time.Text = "5 "
               End Sub)
        Assert.Equal({0, 0, 0}, {Debug_SW, SoundSW, PopupWin_SW})
        Assert.True(Ui.Get(Function() Main.CTI_Start_cmd.Visible))
        ' Restores "5", the value Settings wrote, for the tests that follow.
        Ui.Run(Sub() Main.Get_Data_Disp_Time.Text = "5")
    End Sub

    <Fact>
    Public Sub StartReceiving_RegistersWithTheDigest_AndLogsWholeMessagesInDebugMode()
        ' RestartSW is cleared so the assertion below sees what init set. Debug_SW is put back in
        ' Finally even if init throws, since every later test reads it.
        RestartSW = 0
        Debug_SW = 1
        Try
            Ui.Run(AddressOf UDP_Socket_Init)
        Finally
            Debug_SW = 0
        End Try
        Assert.Equal(1, RestartSW)
        Assert.True(Gateway.WaitFor("201 registered at 127.0.0.1:25160"))
        ' Full-message logging is shown by the reply's status line and the digest challenge header
        ' both being in the log.
        Assert.Contains("<-4--- Status: SIP/2.0 200 OK", Log())
        Assert.Contains("WWW-Authenticate: Digest realm=""gateway""", Log())
    End Sub

    <Fact>
    Public Sub StartReceiving_LogsA5xxReplyAndGoesOn()
        ' A local socket on port 5070 answers the first datagram it receives with a 503 that
        ' carries no challenge.
        Using server As New UdpClient(New IPEndPoint(IPAddress.Loopback, 5070))
            Dim answer As New Thread(Sub()
                                         Dim peer As New IPEndPoint(IPAddress.Any, 0)
                                         ' Receive blocks until the program sends, and fills peer
                                         ' with the sender, so the reply goes back to the
                                         ' program's socket.
                                         server.Receive(peer)
                                         Dim reply() As Byte = Encoding.ASCII.GetBytes("SIP/2.0 503 Service Unavailable" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                                         server.Send(reply, reply.Length, peer)
                                     End Sub)
            answer.Start()
            ' The port is swapped only for this init and restored in Finally, so later tests reach
            ' the gateway again.
            Dim port As Integer = SocketUDPCtrl1.RemotePort
            RestartSW = 0
            SocketUDPCtrl1.RemotePort = 5070
            Try
                Ui.Run(AddressOf UDP_Socket_Init)
            Finally
                SocketUDPCtrl1.RemotePort = port
            End Try
            ' Init returns with RestartSW still 0 and the error line in the log.
            Assert.Equal(0, RestartSW)
            Assert.Contains("<---- Error: 503 Service Unavailable", Log())
        End Using
    End Sub

    <Fact>
    Public Sub IncomingCall_Answers100Trying_ShowsTheCaller_AndEndsOnCancelOrBye()
        Dim waiting As Thread = StartReceiving()
        Try
            ' Popups left visible by earlier tests are counted, so only a new one satisfies the
            ' wait below.
            Dim shown As Integer = Popups().Length
            Ring("invite 0312345678", "<-- SIP/2.0 100 Trying (CSeq: 101 INVITE)")
            Assert.True(WaitUntil(Function() Log().Contains(":通知番号(From)：0312345678【山田太郎】")))
            Assert.True(WaitUntil(Function() Popups().Length > shown))
            ' Splitting on the marker gives one more piece than it has occurrences: a log holding
            ' it twice gives 3, and the final check then waits for 5, one end for the cancel and
            ' one for the bye.
            Dim ended As Integer = Log().Split({":通話終了:"}, StringSplitOptions.None).Length
            Ring("cancel", "<-- SIP/2.0 200 OK (CSeq: 101 CANCEL)")
            ' This number is not in UserName.csv, so the unknown-caller text is expected.
            Ring("invite 09012345678", "<-- SIP/2.0 100 Trying")
            Assert.True(WaitUntil(Function() Log().Contains(":通知番号(From)：09012345678【発信者 不明】")))
            Ring("bye", "<-- SIP/2.0 200 OK (CSeq: 102 BYE)")
            Assert.True(WaitUntil(Function() Log().Split({":通話終了:"}, StringSplitOptions.None).Length = ended + 2))
        Finally
            ' The receive loop is aborted, so the next test can start its own.
            waiting.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub SecondCallDuringACall_IsAnsweredBusy_AndItsAckShowsTheWaitingCall()
        Dim waiting As Thread = StartReceiving()
        Try
            Ring("invite 0312345678", "<-- SIP/2.0 100 Trying")
            Assert.True(WaitUntil(Function() Log().Contains(":通知番号(From)：0312345678【山田太郎】")))
            Dim busy As Integer = Gateway.Count("<-- SIP/2.0 486 Busy Here")
            ' A second invite arrives while the first call is still up, and the gateway is
            ' expected to print a 486 for it.
            Ring("invite 0120123456", "<-- SIP/2.0 100 Trying")
            Assert.True(Gateway.WaitFor("<-- SIP/2.0 486 Busy Here (CSeq: 101 INVITE)", busy + 1))
            Gateway.Send("ack")
            Assert.True(WaitUntil(Function() Log().Contains(":通話中の為に受信出来ません。:")))
            ' ContentText is a non-public instance field, so it is read by reflection.
            Dim content = Function(f As Form) CStr(f.GetType().GetField("ContentText", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
            ' The number is expected in grouped form: 0120123456 becomes "0120-123456".
            Assert.True(WaitUntil(Function() Popups().Any(Function(f) content(f) = "0120-123456")), "the waiting call's popup shows another number")
            ' The bye ends the first call, so no call is left up for the next test.
            Ring("bye", "<-- SIP/2.0 200 OK")
        Finally
            waiting.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub Stop_Deregisters()
        ' Registration completes and the loop is aborted at once; the exit then runs on the UI
        ' thread and is expected to set RestartSW to 3 and deregister.
        StartReceiving().Abort()
        Ui.Run(AddressOf UDP_Socket_Exit)
        Assert.Equal(3, RestartSW)
        Assert.True(Gateway.WaitFor("201 unregistered"))
        Assert.Contains("***** : 電話番号受信終了", Log())
        Assert.StartsWith("受信終了", Ui.Get(Function() Main.Lab_Status.Text))
    End Sub

    <Fact>
    Public Sub SettingsButton_ShowsTheLoadedConnectionData_AndOpensAgainAfterOk()
        ' The second round checks that the dialog opens again after OK has hidden it.
        For round As Integer = 1 To 2
            Dim button As Rectangle = Ui.Get(Function() Main.Button1.RectangleToScreen(Main.Button1.ClientRectangle))
            Click(button.X + 20, button.Y + 10)
            Assert.True(WaitUntil(Function() Ui.Get(Function() Application.OpenForms.OfType(Of Popup)().Any(Function(f) f.Visible))))
            ' Single fails if two Popup forms are open, so the second round also shows that no new
            ' form stands beside the first.
            Dim popup As Popup = Ui.Get(Function() Application.OpenForms.OfType(Of Popup)().Single())
            Dim data As UserControl1 = Ui.Get(Function() popup.Controls.OfType(Of UserControl1)().Single())
            Assert.True(Ui.Get(Function() popup.Visible))
            ' These are the values the fixture's Settings wrote.
            Assert.Equal({"25160", "127.0.0.1", "5060", "201", "user201", "pass201"},
                         Ui.Get(Function() {data.My_Port.Text, data.Server_IP.Text, data.Server_Port.Text, data.My_No.Text, data.SIP_UserID.Text, data.SIP_Password.Text}))
            Ui.Run(Sub() data.Button1.PerformClick())
            Assert.False(Ui.Get(Function() popup.Visible))
        Next
    End Sub

    <Fact>
    Public Sub HelpIcon_ShowsABalloonBesideItWhileTheMouseIsOver()
        ' OnMouseEnter and OnMouseLeave are protected on Control, so they are invoked by
        ' reflection to raise the events without moving the mouse.
        Dim raise = Sub(name As String) GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main.HelpIcon, {EventArgs.Empty})
        Ui.Run(Sub() raise("OnMouseEnter"))
        Dim balloon As BalloonHelp = Ui.Get(Function() Application.OpenForms.OfType(Of BalloonHelp)().Single())
        Dim icon As Rectangle = Ui.Get(Function() Main.HelpIcon.RectangleToScreen(Main.HelpIcon.ClientRectangle))
        Dim bounds As Rectangle = Ui.Get(Function() balloon.Bounds)
        Assert.True(Ui.Get(Function() balloon.Visible))
        ' The balloon must touch the icon's top or bottom edge, sitting either above or below it.
        Assert.True(bounds.Top = icon.Bottom OrElse bounds.Bottom = icon.Top, bounds.ToString() & " " & icon.ToString())
        ' Its horizontal span must contain the icon's centre: an icon at x 100, 20 wide, needs 110
        ' between Left and Right.
        Assert.InRange(icon.X + icon.Width \ 2, bounds.Left, bounds.Right)
        Ui.Run(Sub() raise("OnMouseLeave"))
        Assert.Empty(Ui.Get(Function() Application.OpenForms.OfType(Of BalloonHelp)().ToArray()))
    End Sub

    <Fact>
    Public Sub Simulation_ShowsTheTypedNumberInTheChosenStyle_AndCarriesTheSettingsOver()
        Dim shown As Integer = Popups().Length
        ' A value different from the saved 5, so the next assertion shows that opening the
        ' simulation leaves the main window's time alone.
        Ui.Run(Sub() Main.Get_Data_Disp_Time.Text = "7")
        ' BeginInvoke returns at once, so the test thread is free to wait for the simulation
        ' window while the click runs.
        Ui.Post(Sub() Main.CTI_Simulation.PerformClick())
        Assert.True(WaitUntil(Function() Ui.Get(Function() Application.OpenForms.OfType(Of FrmSimu)().Any(Function(f) f.Visible))))
        Assert.Equal("7", Ui.Get(Function() Main.Get_Data_Disp_Time.Text))     ' opening it keeps the main window's time
        Dim simu As FrmSimu = Ui.Get(Function() Application.OpenForms.OfType(Of FrmSimu)().Single())
        Dim button As Rectangle = Ui.Get(Function() simu.Start_Btn.RectangleToScreen(simu.Start_Btn.ClientRectangle))
        Click(button.X + 20, button.Y + 10)                 ' no number: its message, above the simulation window
        Dim box As Form = Nothing
        Assert.True(WaitUntil(Function()
                                  box = Ui.Get(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
                                  Return box IsNot Nothing
                              End Function), "no message")
        ' The pause lets the box paint before the screenshot.
        Thread.Sleep(500)
        Dim area As Rectangle = Ui.Get(Function() box.RectangleToScreen(box.ClientRectangle))
        Using screen As Bitmap = Screenshot()
            ' A pixel just inside the box's lower-left corner must have the box's own colour.
            Assert.Equal(box.BackColor.ToArgb(), screen.GetPixel(area.X + 5, area.Bottom - 5).ToArgb())
        End Using
        ' The box's title is Tiny_CTI_Agent; Return closes it.
        Keys("Tiny_CTI_Agent", "", "Return")
        Assert.True(WaitUntil(Function() FindWindow("Tiny_CTI_Agent") = ""))
        Thread.Sleep(500)
        ' The empty number showed neither notifier nor popup.
        Assert.False(Ui.Get(Function() TaskbarNotifier1.Visible))
        Assert.Equal(shown, Popups().Length)

        Ui.Run(Sub()
                   simu.Get_Data_DispTime.Text = "2"
                   simu.PopupWin_1.PerformClick()
                   simu.FROMNO.Text = "0312345678"
                   simu.Start_Btn.PerformClick()
               End Sub)
        Dim content = Function() Ui.Get(Function() CStr(GetType(TaskBarNotifier).GetField("ContentText", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(TaskbarNotifier1)))
        ' Popup style 1 is expected to show TaskbarNotifier1 with the number grouped: 0312345678
        ' becomes "03-1234-5678".
        Assert.True(WaitUntil(Function() Ui.Get(Function() TaskbarNotifier1.Visible) AndAlso content() = "03-1234-5678"))
        ' The simulation's display time and popup style are expected to carry over to the main
        ' window.
        Assert.Equal("2", Ui.Get(Function() Main.Get_Data_Disp_Time.Text))
        Assert.True(Ui.Get(Function() Main.PopupWin_1.Checked))
        ' With a display time of 2, the notifier must hide within 10 seconds.
        Assert.True(WaitUntil(Function() Not Ui.Get(Function() TaskbarNotifier1.Visible), 10))

        Ui.Run(Sub()
                   simu.PopupWin_n.PerformClick()
                   simu.Activate()
               End Sub)
        Assert.True(WaitUntil(Function() Ui.Get(Function() Form.ActiveForm Is simu)))
        For Each number As String In {"0120123456", "09012345678"}
            Ui.Run(Sub()
                       simu.FROMNO.Text = number
                       simu.Start_Btn.PerformClick()
                   End Sub)
            ' The pause between the two calls lets the first popup appear before the second.
            Thread.Sleep(700)
        Next
        Assert.True(WaitUntil(Function() Popups().Length = shown + 2))
        ' Skip(shown) leaves the two new popups in the order they opened; the second must lie
        ' wholly above the first.
        Dim stack() As Rectangle = Popups().Skip(shown).Select(Function(f) Ui.Get(Function() f.Bounds)).ToArray()
        Assert.True(stack(1).Bottom <= stack(0).Top, stack(0).ToString() & " " & stack(1).ToString())
        Assert.True(WaitUntil(Function() Popups().Length = shown, 10))
        Ui.Run(Sub()
                   ' The simulation is closed and the main window's time goes back to the saved 5.
                   simu.Finish_Btn.PerformClick()
                   Main.Get_Data_Disp_Time.Text = "5"
               End Sub)
    End Sub

    <Fact>
    Public Sub ListButton_RunsTheEmbeddedTool_WaitsForIt_AndDeletesIt()
        ' The event is set only when PerformClick returns on the UI thread, so its state shows
        ' whether the click is still waiting.
        Dim done As New ManualResetEvent(False)
        Ui.Post(Sub()
                    Main.List_cmd.PerformClick()
                    done.Set()
                End Sub)
        Assert.True(WaitUntil(Function() File.Exists("Pelneto.exe")))
        ' The tool closes itself after five seconds, so a handler that waits for it has not
        ' returned within 2 seconds.
        Assert.False(done.WaitOne(2000), "the list button did not wait for the tool")
        Assert.True(done.WaitOne(20000))
        ' Once the handler returns, the tool's file is gone.
        Assert.False(File.Exists("Pelneto.exe"))
    End Sub

    <Fact>
    Public Sub PasswordDialog_ShowsTheListOnlyForTheRightPassword()
        ' A fresh temporary path shows whether a case writes the file; Finally deletes it and
        ' restores the shared global.
        Dim stored As String = IniFile_Path
        IniFile_Path = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        Try
            ' Three cases: a wrong password with OK, an empty one with Cancel, and the right key
            ' with OK.
            For Each typed As String In {"wrong", "", PasswordKey}
                Run_SW = 0
                Ui.Run(Sub()
                           Dim dialog As New frmDialogs()
                           dialog.Show()
                           dialog.Password_Text.Text = typed
                           If typed = "" Then dialog.Cancel_Btn.PerformClick() Else dialog.OK_Btn.PerformClick()
                       End Sub)
                Dim right As Boolean = typed = PasswordKey
                ' Run_SW is expected to be 0 only for the right key, and 1 otherwise.
                Assert.Equal(If(right, 0, 1), Run_SW)
                Assert.Equal(right, File.Exists(IniFile_Path))
            Next
            ' GetPassword is expected to read back the key that was saved.
            Assert.Equal(PasswordKey, Ui.Get(Function() GetPassword()))
        Finally
            File.Delete(IniFile_Path)
            IniFile_Path = stored
        End Try
    End Sub
End Class
