' Main fills Extensions from the arguments, or with two defaults when there are none, then serves
' HTTP and SIP on background threads while the console thread runs Command. The lock on Extensions
' guards the list, the nonce set and each extension's OwnerId and Contact, which these threads
' share. An HTTP POST binds a free extension to a form id through OwnerId, and a REGISTER with a
' right digest sets that extension's Contact. Command then writes to the first extension with a
' Contact, reusing LastCall's Call-ID and From tag so that cancel, bye and ack follow the last
' invite.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

''' <summary>
''' Stand-in for the home gateway that the agent registers on. It hands out extensions over HTTP
''' (GET /cas_tel_list/, POST /cas_tel_conf/ on port 80), runs SIP registration with an MD5 digest
''' challenge over UDP 5060, and rings the registered extension on typed commands:
''' "invite NUMBER", "cancel", "bye", "ack".
''' Usage: Gateway.exe [address] [extension:user:password ...]
''' </summary>
Module Gateway
    Private Class Extension
        Public Number, User, Password, OwnerId As String
        Public Contact As IPEndPoint
    End Class

    Private Const Realm As String = "gateway"
    Private ReadOnly Extensions As New List(Of Extension)
    Private ReadOnly Nonces As New HashSet(Of String)
    Private ReadOnly Opaque As String = NewToken()
    Private Address As String = "127.0.0.1"
    Private Sip As UdpClient
    Private LastCall As String()                ' 着信先、Call-ID、From tag、発信番号

    Sub Main(ByVal args() As String)
        If args.Length > 0 Then Address = args(0)
        For i As Integer = 1 To args.Length - 1
            Dim parts() As String = args(i).Split(":"c)
            Extensions.Add(New Extension With {.Number = parts(0), .User = parts(1), .Password = parts(2)})
        Next
        If Extensions.Count = 0 Then
            Extensions.Add(New Extension With {.Number = "201", .User = "user201", .Password = "pass201"})
            Extensions.Add(New Extension With {.Number = "202", .User = "user202", .Password = "pass202"})
        End If
        Sip = New UdpClient(New IPEndPoint(IPAddress.Parse(Address), 5060))
        Dim http As New HttpListener()
        http.Prefixes.Add("http://" & Address & ":80/")
        http.Start()
        Dim httpThread As New Thread(Sub() ServeHttp(http)) With {.IsBackground = True}
        httpThread.Start()
        Dim sipThread As New Thread(AddressOf ServeSip) With {.IsBackground = True}
        sipThread.Start()
        Console.WriteLine("gateway on " & Address & " (http 80, sip 5060)")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Command(line.Trim())
            line = Console.ReadLine()
        End While
        ' With no console input left, it serves until it is stopped.
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Sub ServeHttp(ByVal http As HttpListener)
        Do
            Dim ctx As HttpListenerContext = http.GetContext()
            Dim body As String
            Console.WriteLine("<-- " & ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath)
            SyncLock Extensions
                If ctx.Request.Url.AbsolutePath = "/cas_tel_list/" Then
                    Dim free As New List(Of String)
                    For Each ext As Extension In Extensions
                        If ext.OwnerId Is Nothing Then free.Add(ext.Number)
                    Next
                    body = "LogStatus: 0000" & vbCrLf & "ConfList=" & String.Join(",", free) & vbCrLf
                ElseIf ctx.Request.Url.AbsolutePath = "/cas_tel_conf/" AndAlso ctx.Request.HttpMethod = "POST" Then
                    Dim form As New Dictionary(Of String, String)
                    For Each pair As String In New StreamReader(ctx.Request.InputStream).ReadToEnd().Split("&"c)
                        Dim kv() As String = pair.Split("="c)
                        form(Uri.UnescapeDataString(kv(0))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
                    Next
                    Dim ext As Extension = Extensions.Find(Function(x) form.ContainsKey("ip_tel_num") AndAlso x.Number = form("ip_tel_num") AndAlso (x.OwnerId Is Nothing OrElse x.OwnerId = form("id")))
                    If ext Is Nothing Then
                        body = Nothing
                    Else
                        ext.OwnerId = form("id")
                        body = "ip_tel_num=" & ext.Number & vbCrLf & "username=" & ext.User & vbCrLf & "password=" & ext.Password & vbCrLf
                    End If
                Else
                    body = Nothing
                End If
            End SyncLock
            If body Is Nothing Then
                ctx.Response.StatusCode = 404
                body = "not found"
            End If
            Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Sub ServeSip()
        Do
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim text As String = Encoding.GetEncoding("Shift_JIS").GetString(Sip.Receive(sender))
            Dim lines() As String = text.Split({vbCrLf}, StringSplitOptions.None)
            Console.WriteLine("<-- " & lines(0) & If(lines(0).StartsWith("SIP/"), " (CSeq: " & Header(lines, "CSeq") & ")", ""))
            If lines(0).StartsWith("REGISTER ") Then Register(lines, sender)
        Loop
    End Sub

    Private Function Header(ByVal lines() As String, ByVal name As String) As String
        For Each line As String In lines
            If line.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase) Then Return line.Substring(name.Length + 1).Trim()
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Without Authorization, or with a wrong digest, answers 401 with a fresh nonce. A right digest
    ''' records the sender as the extension's contact, or removes it on "Expires: 0", and answers 200.
    ''' </summary>
    Private Sub Register(ByVal lines() As String, ByVal sender As IPEndPoint)
        Dim auth As String = Header(lines, "Authorization")
        Dim ext As Extension = Nothing
        If auth IsNot Nothing Then
            Dim p As Dictionary(Of String, String) = DigestParams(auth)
            SyncLock Extensions
                ext = Extensions.Find(Function(x) x.User = p("username"))
                If ext IsNot Nothing AndAlso (Not Nonces.Contains(p("nonce")) OrElse
                   p("response") <> DigestResponse(ext, p("nonce"), p("nc"), p("cnonce"), p("qop"), "REGISTER", p("uri"))) Then
                    ext = Nothing
                End If
                If ext IsNot Nothing Then
                    ext.Contact = If(Header(lines, "Expires") = "0", Nothing, sender)
                    Console.WriteLine("    " & ext.Number & If(ext.Contact Is Nothing, " unregistered", " registered at " & sender.ToString()))
                End If
            End SyncLock
        End If
        Dim reply As New StringBuilder
        If ext Is Nothing Then
            Dim nonce As String = NewToken()
            SyncLock Extensions
                Nonces.Add(nonce)
            End SyncLock
            reply.Append("SIP/2.0 401 Unauthorized" & vbCrLf)
            AppendDialog(reply, lines)
            reply.Append("WWW-Authenticate: Digest realm=""" & Realm & """, nonce=""" & nonce & """, opaque=""" & Opaque & """, algorithm=MD5, qop=""auth""" & vbCrLf)
        Else
            reply.Append("SIP/2.0 200 OK" & vbCrLf)
            AppendDialog(reply, lines)
            If ext.Contact IsNot Nothing Then reply.Append("Contact: " & Header(lines, "Contact") & ";expires=3600" & vbCrLf)
        End If
        reply.Append("Content-Length: 0" & vbCrLf & vbCrLf)
        Send(reply.ToString(), sender)
    End Sub

    Private Sub AppendDialog(ByVal reply As StringBuilder, ByVal lines() As String)
        reply.Append("Via: " & Header(lines, "Via") & vbCrLf)
        reply.Append("From: " & Header(lines, "From") & vbCrLf)
        Dim toLine As String = Header(lines, "To")
        reply.Append("To: " & toLine & If(toLine.Contains(";tag="), "", ";tag=" & NewToken().Substring(0, 8)) & vbCrLf)
        reply.Append("Call-ID: " & Header(lines, "Call-ID") & vbCrLf)
        reply.Append("CSeq: " & Header(lines, "CSeq") & vbCrLf)
    End Sub

    Private Function DigestParams(ByVal auth As String) As Dictionary(Of String, String)
        Dim p As New Dictionary(Of String, String)
        For Each item As String In auth.Substring(auth.IndexOf(" "c) + 1).Split(","c)
            Dim eq As Integer = item.IndexOf("="c)
            If eq > 0 Then p(item.Substring(0, eq).Trim()) = item.Substring(eq + 1).Trim().Trim(""""c)
        Next
        For Each key As String In {"username", "nonce", "nc", "cnonce", "qop", "uri", "response"}
            If Not p.ContainsKey(key) Then p(key) = ""
        Next
        Return p
    End Function

    ''' <summary>
    ''' RFC 2617 with qop: MD5(MD5(user:realm:password):nonce:nc:cnonce:qop:MD5(method:uri)).
    ''' </summary>
    Private Function DigestResponse(ByVal ext As Extension, ByVal nonce As String, ByVal nc As String, ByVal cnonce As String,
                                    ByVal qop As String, ByVal method As String, ByVal uri As String) As String
        Return MD5Hex(MD5Hex(ext.User & ":" & Realm & ":" & ext.Password) & ":" & nonce & ":" & nc & ":" & cnonce & ":" & qop & ":" & MD5Hex(method & ":" & uri))
    End Function

    Private Function MD5Hex(ByVal text As String) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.ASCII.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Function NewToken() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    Private Sub Send(ByVal text As String, ByVal target As IPEndPoint)
        Dim bytes() As Byte = Encoding.GetEncoding("Shift_JIS").GetBytes(text)
        Sip.Send(bytes, bytes.Length, target)
        Console.WriteLine("--> " & text.Substring(0, text.IndexOf(vbCrLf)))
    End Sub

    ''' <summary>
    ''' invite NUMBER rings the first registered extension; cancel, bye and ack act on the last call.
    ''' </summary>
    Private Sub Command(ByVal line As String)
        Dim words() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Dim ext As Extension
        SyncLock Extensions
            ext = Extensions.Find(Function(x) x.Contact IsNot Nothing)
        End SyncLock
        If ext Is Nothing Then
            Console.WriteLine("no extension is registered")
            Return
        End If
        Dim method As String = words(0).ToUpperInvariant()
        If method = "INVITE" AndAlso words.Length > 1 Then
            LastCall = {ext.Number, NewToken() & "@" & Address, NewToken().Substring(0, 10), words(1)}
        ElseIf LastCall Is Nothing OrElse Not {"CANCEL", "BYE", "ACK"}.Contains(method) Then
            Console.WriteLine("commands: invite NUMBER, cancel, bye, ack")
            Return
        End If
        Dim uri As String = "sip:" & LastCall(0) & "@" & ext.Contact.ToString()
        Dim msg As New StringBuilder
        msg.Append(method & " " & uri & " SIP/2.0" & vbCrLf)
        msg.Append("Via: SIP/2.0/UDP " & Address & ":5060;branch=z9hG4bK" & NewToken().Substring(0, 12) & vbCrLf)
        msg.Append("Max-Forwards: 70" & vbCrLf)
        msg.Append("From: """ & LastCall(3) & """<sip:" & LastCall(3) & "@" & Address & ">;tag=" & LastCall(2) & vbCrLf)
        msg.Append("To: <sip:" & LastCall(0) & "@" & Address & ">" & vbCrLf)
        msg.Append("Call-ID: " & LastCall(1) & vbCrLf)
        msg.Append("CSeq: " & If(method = "BYE", "102", "101") & " " & method & vbCrLf)
        If method = "INVITE" Then msg.Append("Contact: <sip:" & LastCall(3) & "@" & Address & ":5060>" & vbCrLf)
        msg.Append("Content-Length: 0" & vbCrLf & vbCrLf)
        Send(msg.ToString(), ext.Contact)
    End Sub
End Module
