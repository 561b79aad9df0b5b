' Holds one bound UDP socket and a background receive thread that sorts each datagram by its first
' byte. JSON from the configured server goes to a reply queue, or, for peer-match notices, to
' OnPeer on the thread pool; peer packets are routed by their 8-byte tag to a registered punch or
' session. Request serializes server calls under a lock, stamps each with a fresh nonce and waits
' on the reply queue for the matching nonce, adopting any cookie the server hands back. Punch
' registers a tag, sends probes to every candidate and returns the first endpoint that answered,
' probing briefly at a lowered TTL while no session is registered. Dispose closes the sessions and
' then the socket, which ends the receive loop.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' UDP endpoint — 단일 socket 에 여러 peer session 공존.
'''
''' 패킷 첫 바이트 분기:
'''   1) '{' (0x7B)      — 서버 JSON 메시지 (서버 endpoint 에서 온 것만)
'''   2) 231 (0xE7)      — peer 패킷. 두 번째 바이트가 kind, 이어서 8바이트 tag
'''        kind 1,2       — holepunch, tag-keyed punch 풀에 전달
'''        그 외          — tag-keyed session 으로 위임
''' </summary>
Public NotInheritable Class P2PEndpoint
    Implements IDisposable

    ' Windows 에서 UDP 송신 후 ICMP "port unreachable" 가 수신되면
    ' WSAECONNRESET 예외가 동기 소켓으로 튀어나와 recvfrom 을 끊는다
    ' (네트워크 flake 에서 공용 RecvLoop 이 죽는 버그). 해당 예외를
    ' 무시하도록 IOControl 을 건다 (SIO_UDP_CONNRESET = -1744830452).
    Const SIO_UDP_CONNRESET As Integer = -1744830452

    ' --- socket + 수신 스레드
    Friend ReadOnly Sock As Socket
    ''' <summary>
    ''' Only datagrams whose source address and port both equal this endpoint are parsed as
    ''' server JSON, and a Nothing value disables all server traffic.
    ''' </summary>
    Public ReadOnly Server As IPEndPoint
    Private ReadOnly RecvThread As Thread
    ''' <summary>
    ''' Nonzero once Dispose has run, and never reset; every loop and send checks it to stop
    ''' work after close.
    ''' </summary>
    Private mClosed As Integer    ' Interlocked

    ' --- 라우팅 테이블
    Private ReadOnly Sessions As New ConcurrentDictionary(Of ULong, P2PSession)
    ''' <summary>
    ''' Active hole punches keyed by tag; an entry stays registered after a successful Punch
    ''' until EndPunch removes it.
    ''' </summary>
    Private ReadOnly Punches As New ConcurrentDictionary(Of ULong, P2PPunch)

    ' --- 서버 요청 (request/reply)
    Private ReadOnly ReplyQ As New BlockingCollection(Of Dictionary(Of String, Object))(New ConcurrentQueue(Of Dictionary(Of String, Object)))
    ''' <summary>
    ''' Held for a whole Request, so only one request waits on ReplyQ at a time and replies
    ''' cannot be taken by another caller.
    ''' </summary>
    Private ReadOnly ReqLock As New Object()
    ''' <summary>
    ''' Server-issued cookie, kept across requests and echoed as "c" on every later request once
    ''' set.
    ''' </summary>
    Private Cookie As String
    Private NonceSeq As Integer

    ' 서버 측: role=wait 매칭 통지가 오면 호출됨 (별도 스레드)
    Friend OnPeer As Action(Of Dictionary(Of String, Object))

    ''' <summary>
    ''' Length of the low-TTL probing phase that runs before normal probing in Punch.
    ''' </summary>
    Const PrePunchMs As Integer = 300

    ' --- TTL 낮추기 (prepunch). NAT pinhole 은 유지, LAN peer 에는
    ' 중간 라우터 hop-by-hop 소모로 도달 안 하게
    Private ReadOnly TtlLock As New Object()
    ''' <summary>
    ''' Count of punches currently using the lowered TTL; the original value is restored only
    ''' when it drops back to zero.
    ''' </summary>
    Private TtlUsers As Integer
    Private SavedTtl As Short = 128

    ''' <summary>
    ''' The socket is bound and the receive thread started here, so packets can arrive before
    ''' any session or punch is registered; those are dropped.
    ''' </summary>
    Sub New(serverEp As IPEndPoint)
        Server = serverEp
        Sock = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Try
            ' Failures of the reset-suppression and buffer-size settings are swallowed, so the
            ' endpoint still starts, just without them.
            Sock.IOControl(SIO_UDP_CONNRESET, New Byte(3) {}, Nothing)
        Catch ex As Exception
        End Try
        Try
            Sock.ReceiveBufferSize = 4194304
            Sock.SendBufferSize = 1048576
        Catch ex As Exception
        End Try
        ' Port 0 lets the OS choose a free port; LocalPort reports it.
        Sock.Bind(New IPEndPoint(IPAddress.Any, 0))

        RecvThread = New Thread(AddressOf RecvLoop)
        RecvThread.IsBackground = True
        RecvThread.Name = "P2P-UDP"
        RecvThread.Start()
    End Sub

    Public ReadOnly Property LocalPort As Integer
        Get
            ' Returns 0 instead of throwing if the socket is already closed.
            Try : Return CType(Sock.LocalEndPoint, IPEndPoint).Port : Catch : Return 0 : End Try
        End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return mClosed <> 0
        End Get
    End Property

    ''' <summary>
    ''' 이 기기의 모든 LAN(사설망) IP + port 문자열을 반환 (최대 4개).
    ''' </summary>
    Public Shared Function LanList(port As Integer) As List(Of String)
        Dim result As New List(Of String)()
        Try
            Dim nics = NetworkInterface.GetAllNetworkInterfaces()
            For Each nic In nics
                If nic.OperationalStatus <> OperationalStatus.Up Then Continue For
                If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                If nic.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For
                Dim ipProps = nic.GetIPProperties()
                For Each addrInfo In ipProps.UnicastAddresses
                    Dim addr = addrInfo.Address
                    If addr.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                    Dim b = addr.GetAddressBytes()
                    ' 사설망(10/8, 172.16/12, 192.168/16) 주소만
                    Dim isPrivate As Boolean = (b(0) = 10) OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168)
                    If Not isPrivate Then Continue For
                    Dim candidate = addr.ToString() & ":" & port.ToString(CultureInfo.InvariantCulture)
                    If Not result.Contains(candidate) Then
                        result.Add(candidate)
                    End If
                    ' 충분한 수(최대 4개)면 중단
                    If result.Count >= 4 Then Return result
                Next
            Next
        Catch ex As Exception
            ' ignore
        End Try
        ' An empty list is returned when no private IPv4 address is up, or when enumeration
        ' throws.
        Return result
    End Function

    ' -----------------------------------------------------------------
    ' 송신
    ' -----------------------------------------------------------------

    Friend Sub SendRaw(data As Byte(), ep As IPEndPoint)
        ' Send errors are swallowed, so a failed probe or reply is indistinguishable from a
        ' lost datagram.
        If mClosed <> 0 Then Return
        If ep Is Nothing Then Return
        Try
            Sock.SendTo(data, 0, data.Length, SocketFlags.None, ep)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub SendServer(kv() As Object)
        If Server Is Nothing Then Return
        SendRaw(System.Text.Encoding.UTF8.GetBytes(P2PJson.Obj(kv)), Server)
    End Sub

    ''' <summary>
    ''' 서버에 JSON 요청 전송 + 같은 nonce 의 reply 받기.
    ''' 성공 시 reply dict, 실패 시 Nothing. 호출자 스레드에서 블록.
    ''' </summary>
    Friend Function Request(kv() As Object, perTryMs As Integer, tries As Integer) As Dictionary(Of String, Object)
        If Server Is Nothing Then Return Nothing
        SyncLock ReqLock
            ' One nonce covers every resend of this request, so a late reply to an earlier
            ' attempt is still accepted.
            Dim nonce As Integer = Interlocked.Increment(NonceSeq)
            Dim attempt As Integer = 0
            Dim cookieIssued As Integer = 0
            While attempt < tries AndAlso mClosed = 0
                ' The "n" and optional "c" pairs are appended to the caller's key/value array,
                ' which is left unchanged.
                Dim withN As New List(Of Object)(kv)
                withN.Add("n") : withN.Add(nonce)
                If Cookie IsNot Nothing Then withN.Add("c") : withN.Add(Cookie)
                SendServer(withN.ToArray())
                attempt += 1

                Dim sw = Stopwatch.StartNew()
                While True
                    ' Each try waits at most perTryMs; with perTryMs=500, a stale reply after
                    ' 200 ms leaves 300 ms for the next TryTake.
                    Dim remain = perTryMs - CInt(sw.ElapsedMilliseconds)
                    If remain <= 0 Then Exit While
                    Dim reply As Dictionary(Of String, Object) = Nothing
                    If ReplyQ.TryTake(reply, remain) Then
                        ' Replies with another nonce, such as leftovers from a timed-out
                        ' earlier request, are discarded here.
                        If P2PJson.Int(reply, "n", -1) <> nonce Then Continue While
                        If P2PJson.Str(reply, "t") = "cookie" Then
                            Cookie = P2PJson.Str(reply, "c")
                            ' With tries=1, a first cookie reply resets attempt to 0 and the
                            ' request is resent with the cookie; a third cookie reply in one
                            ' request does consume the attempt.
                            cookieIssued += 1
                            ' cookie 경유 재전송은 attempt 소비 X (최대 2번 free)
                            If cookieIssued <= 2 Then attempt -= 1
                            Exit While
                        End If
                        Return reply
                    Else
                        Exit While
                    End If
                End While
            End While
            ' Reached when every try timed out or the endpoint closed; callers get Nothing
            ' rather than an exception.
            Return Nothing
        End SyncLock
    End Function

    ' -----------------------------------------------------------------
    ' 수신 루프
    ' -----------------------------------------------------------------

    Private Sub RecvLoop()
        ' 65536 bytes holds the largest possible UDP datagram, so nothing is truncated.
        Dim buf(65535) As Byte
        While mClosed = 0
            Dim bsz As Integer
            Dim ep As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Try
                bsz = Sock.ReceiveFrom(buf, ep)
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As Exception
                ' Other receive errors are retried after 5 ms unless the endpoint is closing,
                ' keeping the shared loop alive.
                If mClosed <> 0 Then Exit While
                Thread.Sleep(5)
                Continue While
            End Try
            If bsz <= 0 Then Continue While
            Dim from = CType(ep, IPEndPoint)
            ' 수신 endpoint 를 복사해서 사용
            Dim fromP As New IPEndPoint(from.Address, from.Port)

            Try
                Dim k = buf(0)
                ' The length check guarantees a marker byte, a kind byte and a full 8-byte tag
                ' before HandlePeerPacket reads them.
                If k = P2PWire.Magic AndAlso bsz >= P2PWire.HeadLen Then
                    HandlePeerPacket(buf, bsz, fromP)
                ElseIf k = AscW("{"c) AndAlso Server IsNot Nothing AndAlso fromP.Equals(Server) Then
                    ' 실제 서버로부터 온 경우만 처리 (sender 위조 방지)
                    Dim scratch As Dictionary(Of String, Object) = P2PJson.Parse(System.Text.Encoding.UTF8.GetString(buf, 0, bsz))
                    If scratch IsNot Nothing Then HandleServerMessage(scratch)
                End If
            Catch ex As Exception
                ' A handler exception is logged and the loop continues with the next datagram.
                P2PLog.Write("받기 처리 오류: " & ex.Message)
            End Try
        End While
    End Sub

    Private Sub HandleServerMessage(msg As Dictionary(Of String, Object))
        Dim t = P2PJson.Str(msg, "t")
        ' 서버 측: 상대가 매칭되어 왔을 때
        If t = "peer" AndAlso P2PJson.Str(msg, "role") = "wait" Then
            ' The handler is copied once and run on the thread pool, so slow peer handling
            ' never blocks the receive thread.
            Dim handler = OnPeer
            If handler IsNot Nothing Then
                ThreadPool.QueueUserWorkItem(Sub() handler(msg))
            End If
        Else
            ' 일반 요청 응답 → 요청자가 Request() 로 대기 중
            If ReplyQ.Count > 64 Then
                ' When more than 64 replies are queued, one of the oldest is dropped before
                ' adding, keeping the backlog bounded when nobody is waiting in Request.
                Dim trash As Dictionary(Of String, Object) = Nothing
                ReplyQ.TryTake(trash)
            End If
            ReplyQ.Add(msg)
        End If
    End Sub

    Private Sub HandlePeerPacket(buf As Byte(), len As Integer, from As IPEndPoint)
        Dim k = buf(1)
        ' Tag is read from bytes 2..9 in the machine's native byte order.
        Dim tag = BitConverter.ToUInt64(buf, 2)
        Dim pu As P2PPunch = Nothing
        Dim s As P2PSession = Nothing

        ' Punch kinds return here even when no punch or session matches, so they never reach a
        ' session's OnPacket.
        If k = P2PWire.TPunch OrElse k = P2PWire.TPunchAck Then
            If Punches.TryGetValue(tag, pu) Then
                pu.Got(from)
                ' Probe 는 Ack 로 회신. Ack 는 별도 회신 불필요.
                If k = P2PWire.TPunch Then SendRaw(P2PWire.Make(P2PWire.TPunchAck, tag, 0), from)
            ElseIf Sessions.TryGetValue(tag, s) AndAlso k = P2PWire.TPunch Then
                ' Punch 가 이미 끝난 후 늦게 도착한 Probe — session 단계에서 Ack
                SendRaw(P2PWire.Make(P2PWire.TPunchAck, tag, 0), from)
            End If
            Return
        End If

        ' Packets with an unknown tag are silently dropped.
        If Sessions.TryGetValue(tag, s) Then
            s.OnPacket(k, buf, len, from)
        End If
    End Sub

    ' -----------------------------------------------------------------
    ' P2P 홀펀치 (후보 여러 개 동시)
    ' -----------------------------------------------------------------

    Friend Function Punch(tag As ULong, candidates As List(Of IPEndPoint), timeoutMs As Integer) As IPEndPoint
        Dim pu As New P2PPunch(tag)
        ' Registered before the first probe is sent, so an immediate answer already finds the
        ' punch.
        Punches(tag) = pu
        Dim probe As Byte() = P2PWire.Make(P2PWire.TPunch, tag, 0)

        Dim sw = Stopwatch.StartNew()
        ' Skipped when a session is already registered, because TTL is socket-wide and would
        ' also shorten that session's packets.
        If BeginLowTtl() Then
            Try
                Dim pre = Stopwatch.StartNew()
                While pre.ElapsedMilliseconds < PrePunchMs AndAlso mClosed = 0
                    For Each c In candidates
                        SendRaw(probe, c)
                    Next
                    ' Probes are resent every 50 ms until the pre-phase ends or a peer
                    ' answers; the time spent here counts against timeoutMs, since sw is
                    ' already running.
                    If pu.Done.Wait(50) Then Exit While
                End While
            Finally
                EndLowTtl()
            End Try
        End If

        ' Probes go out about every 100 ms; with timeoutMs=2000 that is roughly 20 rounds to
        ' every candidate.
        While sw.ElapsedMilliseconds < timeoutMs AndAlso mClosed = 0
            For Each c In candidates
                SendRaw(probe, c)
            Next
            If pu.Done.Wait(100) Then
                Dim winner = pu.Winner
                Dim i As Integer = 1
                ' Three more probes, 20 ms apart, go to the winner after success, so the other
                ' side also gets a probe to answer.
                While i <= 3
                    SendRaw(probe, winner)
                    Thread.Sleep(20)
                    i += 1
                End While
                Return winner
            End If
        End While
        ' Only a failed punch is unregistered here; a successful one stays in Punches.
        Punches.TryRemove(tag, pu)
        Return Nothing
    End Function

    Private Function BeginLowTtl() As Boolean
        SyncLock TtlLock
            If mClosed <> 0 OrElse Not Sessions.IsEmpty Then Return False

            Try
                ' Only the first concurrent user saves the current TTL, so nested punches do
                ' not save the lowered value of 2.
                If TtlUsers = 0 Then
                    SavedTtl = Sock.Ttl
                    Sock.Ttl = 2
                End If
                TtlUsers += 1
                Return True
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function

    Private Sub EndLowTtl()
        SyncLock TtlLock
            ' Clamping at zero keeps an unmatched call from driving the count negative; TTL is
            ' not restored after close because the socket is gone.
            TtlUsers -= 1
            If TtlUsers <= 0 Then
                TtlUsers = 0
                Try
                    If mClosed = 0 Then Sock.Ttl = SavedTtl
                Catch ex As Exception
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing the entry makes later probes with this tag fall through to the session check or
    ''' be ignored.
    ''' </summary>
    Friend Sub EndPunch(tag As ULong)
        Dim tmp As P2PPunch = Nothing
        Punches.TryRemove(tag, tmp)
    End Sub

    ' -----------------------------------------------------------------
    ' 세션 라우팅
    ' -----------------------------------------------------------------

    Friend Sub AddSession(s As P2PSession)
        ' A later session with the same tag replaces the earlier one in routing.
        Sessions(s.Tag) = s
    End Sub

    Friend Sub RemoveSession(s As P2PSession)
        Dim e As P2PSession = Nothing
        ' Removing only when the registered entry is this exact instance keeps a replaced
        ' session from unregistering its successor.
        If Sessions.TryGetValue(s.Tag, e) AndAlso (e Is s) Then Sessions.TryRemove(s.Tag, e)
    End Sub

    Friend ReadOnly Property SessionCount As Integer
        Get
            Return Sessions.Count
        End Get
    End Property

    ' -----------------------------------------------------------------
    ' Dispose
    ' -----------------------------------------------------------------

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Exchange makes Dispose run its body once, even if it is called concurrently.
        If Interlocked.Exchange(mClosed, 1) <> 0 Then Return

        ' Sessions are closed while the socket is still open, and each Close error is ignored
        ' so the rest still close.
        For Each s In Sessions.Values
            Try : s.Close("끝냄") : Catch ex As Exception : End Try
        Next

        ' Closing the socket makes the blocked ReceiveFrom throw, and the loop then exits
        ' because mClosed is already set.
        Try : Sock.Close() : Catch ex As Exception : End Try
    End Sub

End Class
