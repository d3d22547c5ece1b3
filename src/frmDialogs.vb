''' <summary>
''' Admin password dialog shown at start. Only the right password shows the list button; any other
''' input, or cancel, leaves Run_SW at 1.
''' </summary>
Public Class frmDialogs
    Private Sub frmDialogs_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 1 until the right password is typed, however the dialog is closed.
        Run_SW = 1
    End Sub

    Private Sub OK_Btn_Click(sender As Object, e As EventArgs) Handles OK_Btn.Click
        If Password_Text.Text = PasswordKey Then
            WriteIni("Passwd", "Prompt", Password_Text.Text, IniFile_Path)
            Run_SW = 0
        End If
        Me.Close()
    End Sub

    Private Sub Cancel_Btn_Click(sender As Object, e As EventArgs) Handles Cancel_Btn.Click
        Me.Close()
    End Sub
End Class
