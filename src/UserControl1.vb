''' <summary>
''' Fills text boxes from the CTI_ setting variables on load and closes the hosting form when
''' Button1 is clicked; popup closing is always accepted.
''' </summary>
Public Class UserControl1
    Implements Popup.IPopupUserControl

    Private Sub UserControl1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'CTI関連
        My_Port.Text = CTI_My_Port
        Server_IP.Text = CTI_Server_IP
        Server_Port.Text = CTI_Server_Port
        My_No.Text = CTI_My_No
        SIP_UserID.Text = CTI_SIP_UserID
        SIP_Password.Text = CTI_SIP_Password
    End Sub

    ''' <summary>
    ''' Always True, so this control never blocks the popup from closing.
    ''' </summary>
    Public Function AcceptPopupClosing() As Boolean Implements Popup.IPopupUserControl.AcceptPopupClosing
        Return True
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Redraws the form hosting this control, then closes it.
        Call FindForm().Invalidate()
        Call FindForm().Close()
    End Sub
End Class
