Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' UDP transport of the SIP exchange. Open creates the socket, Bind binds it to BindIP:LocalPort
''' and starts a background thread that raises DataArrival for every datagram. SendDataTo sends
''' from the same socket, so replies come back to the bound port.
''' </summary>
Public Class SocketUDPCtrl
    Public Property RemoteIP As String
    Public Property RemotePort As Integer
    Public Property BindIP As String
    Public Property LocalPort As Integer

    Public Event DataArrival(ByVal sender As Object, ByVal recv_data() As Byte, ByVal recv_bytes As Integer)
    Public Event [Error](ByVal sender As Object, ByVal err_msg As String)

    Private Sock As Socket

    Public Sub Open()
        Try
            Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Catch ex As Exception
            RaiseEvent [Error](Me, ex.Message)
        End Try
    End Sub

    Public Sub Bind()
        Try
            Sock.Bind(New IPEndPoint(IPAddress.Parse(BindIP), LocalPort))
            Dim receiver As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "SocketUDPCtrl"}
            receiver.Start()
        Catch ex As Exception
            RaiseEvent [Error](Me, ex.Message)
        End Try
    End Sub

    Public Sub SendDataTo(ByVal send_data() As Byte)
        Try
            Sock.SendTo(send_data, New IPEndPoint(IPAddress.Parse(RemoteIP), RemotePort))
        Catch ex As Exception
            RaiseEvent [Error](Me, ex.Message)
        End Try
    End Sub

    Private Sub ReceiveLoop()
        Dim buffer(65535) As Byte
        Dim remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        Do
            Try
                ' Polls instead of blocking in ReceiveFrom: a thread blocked there delays the
                ' process's end by a second under Mono, long enough for a restarted copy to see
                ' this one still running.
                If Not Sock.Poll(100000, SelectMode.SelectRead) Then Continue Do
                Dim n As Integer = Sock.ReceiveFrom(buffer, remote)
                Dim recv_data(n - 1) As Byte
                Array.Copy(buffer, recv_data, n)
                RaiseEvent DataArrival(Me, recv_data, n)
            Catch ex As Exception
                RaiseEvent [Error](Me, ex.Message)
                Return
            End Try
        Loop
    End Sub
End Class
