<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A UI thread for the program's forms. Cti_Module is first touched there, as Sub Main does on
''' the program's own UI thread, so its popup window belongs to a thread that pumps messages.
''' </summary>
Public Module Ui
    Private Invoker As Control

    Private Sub Start()
        SyncLock GetType(Ui)
            If Invoker IsNot Nothing Then Return
            Dim ready As New ManualResetEvent(False)
            Dim t As New Thread(Sub()
                                    Dim c As New Control()
                                    c.CreateControl()
                                    Cmd_Arg = String.Empty
                                    Invoker = c
                                    ready.Set()
                                    Application.Run()
                                End Sub) With {.IsBackground = True}
            t.SetApartmentState(ApartmentState.STA)
            t.Start()
            ready.WaitOne()
        End SyncLock
    End Sub

    Public Sub Run(ByVal action As Action)
        Start()
        Invoker.Invoke(action)
    End Sub

    Public Function [Get](Of T)(ByVal f As Func(Of T)) As T
        Start()
        Return CType(Invoker.Invoke(f), T)
    End Function

    Public Sub Post(ByVal action As Action)
        Start()
        Invoker.BeginInvoke(action)
    End Sub

    Public Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If watch.Elapsed.TotalSeconds > seconds Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public ReadOnly Property TestDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Settings file text in the program's layout: one section per name, holding "Prompt=value".
    ''' </summary>
    Public Function IniText(ParamArray pairs() As String) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To pairs.Length - 1 Step 2
            sb.Append("[" & pairs(i) & "]" & vbCrLf & "Prompt=" & pairs(i + 1) & vbCrLf)
        Next
        Return sb.ToString()
    End Function

    Public Function Settings(ByVal myPort As String, Optional ByVal password As String = "pass201") As String
        Return IniText("My_No", "201", "My_Port", myPort, "Server_IP", "127.0.0.1", "Server_Port", "5060",
                       "SIP_UserID", "user201", "SIP_Password", password, "Get_Data_Disp_Time", "5",
                       "Debug_SW", "0", "Sound_SW", "0", "PopupWin_SW", "0")
    End Function

    Public Function ReadShiftJis(ByVal file As String) As String
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file, Encoding.GetEncoding("Shift_JIS")), "")
    End Function
End Module

''' <summary>
''' The home gateway stand-in as a process with its console.
''' </summary>
Public Class GatewayProcess
    Implements IDisposable

    Private ReadOnly Proc As Process
    Private ReadOnly Lines As New List(Of String)

    Public Sub New(Optional ByVal extensions As String = "")
        Dim info As New ProcessStartInfo("mono", "Gateway.exe 127.0.0.1 " & extensions) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = TestDir}
        Proc = Process.Start(info)
        AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data) : End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
        Assert.True(WaitFor("gateway on"), "the gateway stand-in did not start")
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock Lines
                Return String.Join(vbLf, Lines)
            End SyncLock
        End Get
    End Property

    Public Sub Send(ByVal command As String)
        Proc.StandardInput.WriteLine(command)
        Proc.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Waits until text has appeared at least count times in what the gateway printed.
    ''' </summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal count As Integer = 1, Optional ByVal seconds As Integer = 20) As Boolean
        Return WaitUntil(Function() Me.Count(text) >= count, seconds)
    End Function

    ''' <summary>
    ''' How many times text stands in what the gateway printed.
    ''' </summary>
    Public Function Count(ByVal text As String) As Integer
        Dim printed As String = Output
        Return (printed.Length - printed.Replace(text, "").Length) \ text.Length
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.Kill()
        Proc.WaitForExit()
    End Sub
End Class

''' <summary>
''' The program started as a user starts it, from a folder of its own with the gateway setting
''' pointed at this machine.
''' </summary>
Public Class AgentProcess
    Implements IDisposable

    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "agent-" & Guid.NewGuid().ToString("N"))
    Public Proc As Process

    Public Sub New(Optional ByVal ini As String = Nothing)
        Directory.CreateDirectory(Dir)
        For Each f As String In Directory.GetFiles(TestDir)
            If f.EndsWith(".dll") OrElse f.EndsWith("Tiny_CTI_Agent.exe") Then File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        File.WriteAllText(Path.Combine(Dir, "Tiny_CTI_Agent.exe.config"),
                          File.ReadAllText(Path.Combine(TestDir, "Tiny_CTI_Agent.exe.config")).Replace("192.168.1.1", "127.0.0.1"))
        If ini IsNot Nothing Then File.WriteAllText(Path.Combine(Dir, "CTIAgent.ini"), ini, Encoding.GetEncoding("Shift_JIS"))
    End Sub

    ''' <summary>
    ''' Runs the program as run-here.sh does: through Mono's runtime under the name Tiny_CTI_Agent,
    ''' the process name that the double-start guard and the stop look for. A clock speed above 1
    ''' runs its clock, and that of every copy it starts, that many times faster (libfaketime).
    ''' </summary>
    Public Function Start(Optional ByVal args As String = "", Optional ByVal clockSpeed As Integer = 1) As Process
        If Not File.Exists(Path.Combine(Dir, "Tiny_CTI_Agent")) Then
            Dim link As New ProcessStartInfo("sh", "-c ""m=$(readlink -f $(command -v mono)); ln -f $m Tiny_CTI_Agent 2>/dev/null || cp $m Tiny_CTI_Agent""") With {
                .UseShellExecute = False, .WorkingDirectory = Dir}
            Process.Start(link).WaitForExit()
        End If
        Dim info As New ProcessStartInfo(Path.Combine(Dir, "Tiny_CTI_Agent"), "Tiny_CTI_Agent.exe " & args) With {.UseShellExecute = False, .WorkingDirectory = Dir}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If clockSpeed > 1 Then
            info.EnvironmentVariables("LD_PRELOAD") = Directory.GetDirectories("/usr/lib").Select(Function(d) d & "/faketime/libfaketime.so.1").First(AddressOf File.Exists)
            info.EnvironmentVariables("FAKETIME") = "+0 x" & clockSpeed
        End If
        Proc = Process.Start(info)
        Return Proc
    End Function

    Public Function Text(ByVal name As String) As String
        Dim file As String = Path.Combine(Dir, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file, If(name = "LogFile.txt", Encoding.UTF8, Encoding.GetEncoding("Shift_JIS"))), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p As Process In Process.GetProcessesByName("Tiny_CTI_Agent")
            p.Kill()
            p.WaitForExit()
        Next
        ' A copy that the program started is not this process's child: it stays a zombie until
        ' init reaps it, and the next start's double-start guard would count it.
        WaitUntil(Function() Process.GetProcessesByName("Tiny_CTI_Agent").Length = 0)
        Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>
''' Mouse and keyboard through xdotool, and the program's windows found by their titles.
''' </summary>
Public Module Desktop
    Public Function Xdotool(ByVal args As String) As String
        Dim info As New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim result As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return result.Trim()
        End Using
    End Function

    ''' <summary>
    ''' First visible window whose title is exactly the given one, or "". Titles are compared
    ''' here because xdotool's own name search does not match Japanese titles.
    ''' </summary>
    Public Function FindWindow(ByVal title As String) As String
        For Each id As String In Xdotool("search --onlyvisible --name .").Split(ChrW(10))
            If id <> "" AndAlso Xdotool("getwindowname " & id) = title Then Return id
        Next
        Return ""
    End Function

    Public Function WindowBounds(ByVal id As String) As Rectangle
        Dim values As New Dictionary(Of String, Integer)
        For Each line As String In Xdotool("getwindowgeometry --shell " & id).Split(ChrW(10))
            Dim kv() As String = line.Split("="c)
            If kv.Length = 2 AndAlso Integer.TryParse(kv(1), Nothing) Then values(kv(0)) = Integer.Parse(kv(1))
        Next
        Return New Rectangle(values("X"), values("Y"), values("WIDTH"), values("HEIGHT"))
    End Function

    Public Function Screenshot() As Bitmap
        Dim shot As String = Path.Combine(Path.GetTempPath(), "screen.png")
        Process.Start("import", "-window root " & shot).WaitForExit()
        Using file As New Bitmap(shot)
            Return New Bitmap(file)
        End Using
    End Function

    Public Sub Click(ByVal x As Integer, ByVal y As Integer)
        Xdotool("mousemove " & x & " " & y & " click 1")
        Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' Brings the window with the given title to the front, types into it and presses a key.
    ''' </summary>
    Public Sub Keys(ByVal window As String, ByVal typed As String, ByVal key As String)
        If window <> "" Then Xdotool("windowactivate --sync " & FindWindow(window))
        Thread.Sleep(300)
        If typed <> "" Then Xdotool("type --delay 30 """ & typed & """")
        Xdotool("key " & key)
    End Sub
End Module
