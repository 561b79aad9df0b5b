' Stand-in for the P2P rendezvous server (outside this program): JSON datagrams over UDP on the
' port given as the first argument (default 7443). A waiter registers its id ("reg", kept alive
' with "ka", dropped with "unreg"); a "join" for that id gets the waiter's public and private
' addresses, and the waiter is sent the joiner's, with one request id and token for both, so the
' two sides punch to each other. The P2P code asks for no relay, so none is offered.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Script.Serialization

Module Rendezvous

    Private ReadOnly Json As New JavaScriptSerializer
    Private ReadOnly Waiters As New Dictionary(Of String, Tuple(Of IPEndPoint, Object))
    Private Sock As UdpClient

    Private Sub Send(ep As IPEndPoint, ParamArray kv As Object())
        Dim d As New Dictionary(Of String, Object)
        For i = 0 To kv.Length - 2 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Dim b = Encoding.UTF8.GetBytes(Json.Serialize(d))
        Sock.Send(b, b.Length, ep)
    End Sub

    Sub Main(args As String())
        Sock = New UdpClient(New IPEndPoint(IPAddress.Any, If(args.Length > 0, CInt(args(0)), 7443)))
        Console.WriteLine("Rendezvous stand-in on UDP " & Sock.Client.LocalEndPoint.ToString())
        While True
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim m As Dictionary(Of String, Object)
            Try
                m = Json.Deserialize(Of Dictionary(Of String, Object))(Encoding.UTF8.GetString(Sock.Receive(from)))
            Catch ex As Exception
                Continue While
            End Try
            Dim n = If(m.ContainsKey("n"), m("n"), Nothing), id = If(m.ContainsKey("id"), CStr(m("id")), "")
            Select Case If(m.ContainsKey("t"), CStr(m("t")), "")
                Case "reg"
                    Waiters(id) = Tuple.Create(from, If(m.ContainsKey("lan"), m("lan"), New Object() {}))
                    Send(from, "t", "reg_ok", "pub", from.ToString(), "ka", 20, "n", n)
                Case "ka"
                    Send(from, "t", If(Waiters.ContainsKey(id), "ka_ok", "err"), "code", "notfound", "pub", from.ToString(), "n", n)
                Case "unreg"
                    Waiters.Remove(id)
                    Send(from, "t", "unreg_ok", "n", n)
                Case "join"
                    If Not Waiters.ContainsKey(id) Then
                        Send(from, "t", "err", "code", "notfound", "n", n)
                    Else
                        Dim w = Waiters(id), pid = Guid.NewGuid().ToString("N"), tok = Guid.NewGuid().ToString("N")
                        Send(w.Item1, "t", "peer", "role", "wait", "pid", pid, "tok", tok, "pub", from.ToString(), "lan", If(m.ContainsKey("lan"), m("lan"), New Object() {}))
                        Send(from, "t", "peer", "pid", pid, "tok", tok, "pub", w.Item1.ToString(), "lan", w.Item2, "n", n)
                    End If
            End Select
        End While
    End Sub

End Module
