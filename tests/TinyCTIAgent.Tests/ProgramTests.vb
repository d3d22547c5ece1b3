''' <summary>
''' The program run as its own process, as a user runs it, for the jobs that end the process.
''' </summary>
<Collection("Program")>
Public Class ProgramTests
    ''' <summary>
    ''' FindWindow compares whole titles, so these must match the program's titles exactly.
    ''' </summary>
    Private Const MainTitle As String = "超簡単ＣＴＩエージェント"
    Private Const DialogTitle As String = "管理者パスワード"

    ''' <summary>
    ''' Thirty seconds allows for the process start-up; the half-second pause lets the window settle
    ''' before its geometry is read.
    ''' </summary>
    Private Shared Function WaitForWindow(ByVal title As String) As Rectangle
        Assert.True(WaitUntil(Function() FindWindow(title) <> "", 30), "no window " & title)
        Thread.Sleep(500)
        Return WindowBounds(FindWindow(title))
    End Function

    <Fact>
    Public Sub SavedSettings_AreReadAndWrittenBack_AndOptionsAreSavedOnStop()
        Dim shown As String = IniText("My_No", "201", "My_Port", "25180", "Server_IP", "127.0.0.1", "Server_Port", "5060",
                                      "SIP_UserID", "user201", "SIP_Password", "pass201", "Get_Data_Disp_Time", "7",
                                      "Debug_SW", "1", "Sound_SW", "0", "PopupWin_SW", "1")
        ' The file is written with spaces around "=", and the check below expects the program to
        ' write it back in the plain "Prompt=value" form.
        Using agent As New AgentProcess(shown.Replace("Prompt=", "Prompt = "))
            agent.Start()
            WaitForWindow(DialogTitle)
            ' Escape dismisses the password dialog without a password.
            Keys(DialogTitle, "", "Escape")
            Dim main As Rectangle = WaitForWindow(MainTitle)
            ' Carriage returns are dropped on both sides, so only the text is compared, not the
            ' line endings.
            Assert.True(WaitUntil(Function() agent.Text("CTIAgent.ini").Replace(vbCr, "") = shown.Replace(vbCr, "")), agent.Text("CTIAgent.ini"))

            Click(main.X + 219, main.Y + 83)            ' 着信音の出力: 有り
            ' The close icon, 20 px in from the window's right edge.
            Click(main.Right - 20, main.Y + 12)         ' the close icon
            WaitForWindow("確認")
            Keys("確認", "", "Return")
            Assert.True(agent.Proc.WaitForExit(20000))
            ' Only Sound_SW is expected to change, from 0 to 1, when the program is stopped.
            Assert.Equal(shown.Replace("[Sound_SW]" & vbCrLf & "Prompt=0", "[Sound_SW]" & vbCrLf & "Prompt=1").Replace(vbCr, ""),
                         agent.Text("CTIAgent.ini").Replace(vbCr, ""))
        End Using
    End Sub

    <Fact>
    Public Sub Start_AsksForThePasswordOnce_AndRefusesASecondCopy()
        ' Two folders with different ports; the second is used only to try starting a second copy.
        Using first As New AgentProcess(Settings("25190")), second As New AgentProcess(Settings("25191"))
            first.Start()
            WaitForWindow(DialogTitle)
            Keys(DialogTitle, PasswordKey, "Return")
            WaitForWindow(MainTitle)
            ' The key is saved to CTI_Agent.ini, a different file from CTIAgent.ini.
            Assert.Contains("Prompt=" & PasswordKey, first.Text("CTI_Agent.ini"))

            ' The settings are read before the second copy starts, to show the refused copy leaves
            ' them unchanged.
            Dim settings As String = second.Text("CTIAgent.ini")
            Dim copy As Process = second.Start()
            WaitForWindow("OK")                             ' the refusal's message box, which has no title
            ' An empty window name sends Return to whichever window has focus.
            Keys("", "", "Return")
            Assert.True(copy.WaitForExit(20000), "the second copy did not end")
            Assert.Equal(settings, second.Text("CTIAgent.ini"))
            Assert.False(first.Proc.HasExited)

            first.Proc.Kill()
            first.Proc.WaitForExit()
            ' Restarted from the same folder, the program is expected to skip the password dialog
            ' now that the key is saved.
            first.Start()
            WaitForWindow(MainTitle)
            Assert.Equal("", FindWindow(DialogTitle))
        End Using
    End Sub

    <Fact>
    Public Sub FirstRun_TakesAnExtensionFromTheGateway_OrEndsWithItsMessage()
        ' The gateway is given one extension, in the form number:user:password.
        Using gateway As New GatewayProcess("201:user201:pass201")
            ' No ini is written, so this is a first run.
            Using agent As New AgentProcess()
                agent.Start()
                WaitForWindow(DialogTitle)
                Keys(DialogTitle, "", "Escape")
                WaitForWindow(MainTitle)
                Assert.True(gateway.WaitFor("<-- POST /cas_tel_conf/"))
                ' Port 25060 and Sound_SW 1 come from the first run itself; the extension data
                ' come from the gateway.
                Dim expected As String = IniText("My_No", "201", "My_Port", "25060", "Server_IP", "127.0.0.1", "Server_Port", "5060",
                                                 "SIP_UserID", "user201", "SIP_Password", "pass201", "Get_Data_Disp_Time", "5",
                                                 "Debug_SW", "0", "Sound_SW", "1", "PopupWin_SW", "0")
                Assert.True(WaitUntil(Function() agent.Text("CTIAgent.ini").Replace(vbCr, "") = expected.Replace(vbCr, "")), agent.Text("CTIAgent.ini"))
            End Using
            EndsWithTheGatewayMessage()                 ' no free extension is left
            ' Across both runs, the gateway printed the POST line only once.
            Assert.Equal(1, gateway.Count("<-- POST /cas_tel_conf/"))
        End Using
        ' The gateway is killed by now, so this run finds nothing to answer it.
        EndsWithTheGatewayMessage()                     ' no gateway answers
    End Sub

    ''' <summary>
    ''' On the message window, Return ends the process, and no settings file is left behind.
    ''' </summary>
    Private Shared Sub EndsWithTheGatewayMessage()
        Using agent As New AgentProcess()
            agent.Start()
            WaitForWindow(DialogTitle)
            Keys(DialogTitle, "", "Escape")
            WaitForWindow("CTI_Agentシステム")
            Keys("CTI_Agentシステム", "", "Return")
            Assert.True(agent.Proc.WaitForExit(20000))
            Assert.Equal("", agent.Text("CTIAgent.ini"))
        End Using
    End Sub

    <Fact>
    Public Sub StartReceiving_WithWrongCredentials_GivesTheInputError()
        Using gateway As New GatewayProcess(), agent As New AgentProcess(Settings("25195", "wrong"))
            ' Started with Continue, the run goes straight to the login error with no password
            ' dialog.
            agent.Start("Continue")
            WaitForWindow("CTI_Agent:ログインエラー")
            Assert.Contains("内線番号／SIP UserID／SIP Passwordの関係に入力ミスあり", agent.Text("LogFile.txt"))
            ' The gateway never printed a registration for the wrong credentials.
            Assert.DoesNotContain("registered", gateway.Output)
            Keys("CTI_Agent:ログインエラー", "", "Return")
            Assert.True(agent.Proc.WaitForExit(20000), "the program did not end")
        End Using
    End Sub

    <Fact>
    Public Sub AfterAnHour_TheProgramDeregisters_SavesTheOptions_AndANewCopyReceives()
        Using gateway As New GatewayProcess(), agent As New AgentProcess(Settings("25200"))
            agent.Start("", 120)                        ' an hour passes in 30 seconds
            WaitForWindow(DialogTitle)
            Keys(DialogTitle, "", "Escape")
            Dim main As Rectangle = WaitForWindow(MainTitle)
            Click(main.X + 219, main.Y + 83)            ' 着信音の出力: 有り
            Click(main.X + 80, main.Y + 219)            ' 受信開始
            Assert.True(gateway.WaitFor("201 registered at 127.0.0.1:25200"))
            ' Up to 60 seconds for the deregistration, since the faster clock still needs about 30
            ' seconds for the hour.
            Assert.True(gateway.WaitFor("201 unregistered", 1, 60))
            Assert.True(agent.Proc.WaitForExit(20000))
            Assert.True(gateway.WaitFor("201 registered at 127.0.0.1:25200", 2))
            ' The first process has exited, so exactly one process of that name, the new copy,
            ' must remain.
            Dim copy As Process = Assert.Single(Process.GetProcessesByName("Tiny_CTI_Agent"))
            ' /proc cmdline separates arguments with NUL and ends with one, so a copy started with
            ' Continue last ends in "Continue" & NUL.
            Assert.EndsWith("Continue" & vbNullChar, File.ReadAllText("/proc/" & copy.Id & "/cmdline"))
            Assert.Contains("[Sound_SW]" & vbLf & "Prompt=1", agent.Text("CTIAgent.ini").Replace(vbCr, ""))
            ' Both copies log to the same LogFile.txt; two marker lines split it into 3 pieces.
            Assert.True(WaitUntil(Function() agent.Text("LogFile.txt").Split({"UDP_Socket_Waiting Enter"}, StringSplitOptions.None).Length = 3))
        End Using
    End Sub

    <Fact>
    Public Sub Minimizing_HidesTheWindowBehindTheTrayIcon_AndTheIconBringsItBack()
        Using agent As New AgentProcess(Settings("25210"))
            agent.Start()
            WaitForWindow(DialogTitle)
            Keys(DialogTitle, "", "Escape")
            Dim main As Rectangle = WaitForWindow(MainTitle)
            ' Clicking the title bar first gives the window focus.
            Click(main.X + 100, main.Y + 12)            ' the title bar
            ' The minimize icon, 39 px in from the right edge.
            Click(main.Right - 39, main.Y + 12)         ' the minimize icon
            Assert.True(WaitUntil(Function() FindWindow(MainTitle) = ""))
            ' Mono's balloon tip covers the icon for about ten seconds, and a click on it only
            ' closes it, so the icon is clicked until the window is back.
            Assert.True(WaitUntil(Function()
                                      Dim icon As Point = TrayIcon()
                                      If icon = Point.Empty Then Return False
                                      Click(icon.X, icon.Y)
                                      Return WaitUntil(Function() FindWindow(MainTitle) <> "", 3)
                                  End Function, 40), "the tray icon did not bring the window back")
        End Using
    End Sub

    ''' <summary>
    ''' The centre of the icon docked in the panel at the bottom of the screen, or Point.Empty.
    ''' Its window is looked up rather than its pixels: a closed popup or balloon can leave its
    ''' picture over the icon until the icon is painted again.
    ''' </summary>
    Private Shared Function TrayIcon() As Point
        ' xdotool prints the display size as "width height".
        Dim size() As String = Xdotool("getdisplaygeometry").Split(" "c)
        Dim screen As New Rectangle(0, 0, CInt(size(0)), CInt(size(1)))
        ' Only windows with an empty name are searched.
        For Each id As String In Xdotool("search --onlyvisible --name ^$").Split(ChrW(10))
            Dim icon As Rectangle = If(id = "", Rectangle.Empty, WindowBounds(id))
            ' A dock icon is narrower than 30 px, ends within 25 px of the screen bottom and lies
            ' wholly on screen: on a 768 px screen, an icon at y 748 that is 18 high ends at 766,
            ' above the 743 limit.
            If icon.Width < 30 AndAlso icon.Bottom > screen.Bottom - 25 AndAlso screen.Contains(icon) Then
                Return New Point(icon.X + icon.Width \ 2, icon.Y + icon.Height \ 2)
            End If
        Next
        Return Point.Empty
    End Function
End Class
