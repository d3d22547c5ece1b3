''' <summary>
''' Admin password dialog shown at start. Only the right password shows the list button; any other
''' input, or cancel, leaves Run_SW at 1.
''' </summary>
Public Class frmDialogs
    Private Sub frmDialogs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Run_SW = 1
    End Sub

    Private Sub OK_Btn_Click(sender As Object, e As EventArgs) Handles OK_Btn.Click
        If Password_Text.Text = PasswordKey Then
            WriteIni("Passwd", "Prompt", Password_Text.Text, IniFile_Path)
            Run_SW = 0
        Else
            Run_SW = 1
        End If
        Me.Close()
    End Sub

    Private Sub Cancel_Btn_Click(sender As Object, e As EventArgs) Handles Cancel_Btn.Click
        Run_SW = 1
        Me.Close()
    End Sub
End Class
