Imports System.Diagnostics

Module INI_write
    ''' <summary>
    ''' The INI file is looked up in the folder the executable started from.
    ''' </summary>
    Public IniFile_Path As String = Application.StartupPath & "\CTI_Agent.ini"
    Public Const PasswordKey As String = "M7rQ-z7Pg-Li2R-O2NK"
    Public Run_SW As Integer

    ''' <summary>
    ''' Stores the first argument, refuses a second running instance, sets Run_SW from the password
    ''' setting and then runs FrmMain.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        'コマンドが使用されている場合、その引数を配列に取得する
        If args.Length <> 0 Then
            '配列argsには、引数が一つずつ格納されている
            Dim cmds As String() = System.Environment.GetCommandLineArgs()
            ' GetCommandLineArgs puts the executable at index 0, so index 1 is the first real
            ' argument.
            Cmd_Arg = cmds(1)
        Else
            Cmd_Arg = String.Empty
        End If

        'すでに起動していると判断する場合
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            '文旧ダイアログボックスを表示する
            MessageBox.Show("二重起動を禁止します")
            '終了する
            End
        End If

        ' Equal to the key means List_cmd is shown. Otherwise, with no argument the dialog is
        ' shown, and with an argument Run_SW 1 hides List_cmd.
        If GetPassword() = PasswordKey Then                     '¥Password入力なし
            Run_SW = 0
        Else
            If Cmd_Arg = String.Empty Then                      'Password有り
                frmDialogs.ShowDialog()
            Else
                Run_SW = 1
            End If
        End If
        If Run_SW = 0 Then
            FrmMain.List_cmd.Visible = True
        Else
            FrmMain.List_cmd.Visible = False
        End If

        Application.Run(FrmMain)
    End Sub

    Public Function GetPassword() As String
        ' On any read error the function returns True converted to the string "True".
        On Error GoTo L0
        GetPassword = ReadINI("Passwd", "Prompt", "", IniFile_Path)
        Exit Function
L0:
        GetPassword = True
    End Function


End Module
