Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' P2P 세션 1개 — 신뢰 전송 계층.
''' 구조: [상대 프로그램] ↔ 로컬 TCP ↔ [TcpStream] ⇄ UDP(이 계층) ⇄ [TcpStream] ↔ 로컬 TCP ↔ 상대의 실제 대상.
''' 즉 TCP를 양끝에서 종단(terminate)하고, 그 사이의 UDP 위에서 선택 재전송·순서 보장·혼잡 제어를 한다.
''' 한 세션 안에 여러 TCP 연결(스트림)이 다중화된다.
''' </summary>
Public NotInheritable Class P2PSession
    Implements IDisposable

    ' ── 상수
    Private Const Mss As Integer = 1180     ' UDP datagram 크기(헤더 포함)
    Friend Const MaxChunk As Integer = 1177  ' DATA 프레임 하나에 실을 페이로드 최대 크기
    Private Const HighWater As Long = 98304 ' 보내기 큐가 이 바이트 이상이면 쓰기 측을 잠시 막는다(블로킹 TCP의 배압)
    Private Const DeadMs As Long = 20000 ' 이만큼 패킷이 안 오면 죽은 것으로 판단

    ' 프레임 종류(TCP 흉내)
    Friend Const KOpen As Byte = 1   ' 새 스트림 열림(joiner → server)
    Friend Const KData As Byte = 2   ' 스트림 데이터
    Friend Const KFin As Byte = 3    ' 스트림 종료(TCP FIN 흉내)

    Private ReadOnly Ep As P2PEndpoint
    Friend ReadOnly Tag As ULong
    Private mPeer As IPEndPoint

    Public ReadOnly IsJoiner As Boolean

    ' server 쪽 — 실제 갈 곳(OPEN이 오면 이것으로 TCP 연결)
    Private ReadOnly TargetHost As String
    Private ReadOnly TargetPort As Integer
    Public ReadOnly PathName As String

    Private ReadOnly Sync As New Object
    Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()

    ' ── 송신(신뢰 전송) — 선택 재전송 + 혼잡 창 AIMD
    Private NextSeq As UInteger
    Private ReadOnly Unacked As New SortedDictionary(Of UInteger, OutPkt)
    Private ReadOnly SendQ As New Queue(Of Byte())   ' 아직 보내지 못한 스트림 프레임(seq 미부여)
    Private SendQBytes As Long                       ' SendQ가 먹은 메모리(원자, 배압 키)
    Private Cwnd As Double = 32
    Private Ssthresh As Double = 128
    Private Const MaxCwnd As Double = 1024
    Private Srtt As Double = -1
    Private RttVar As Double
    Private Rto As Double = 400
    Private LastLoss As Long = -100000
    Private MinRtt As Double = -1                ' 지금까지 본 기본 왕복(=기본 지연). 큐 지연 감지의 기준
    Private MinRttAt As Long
    Private LastShrink As Long = -100000         ' 창 축소는 최대 (srtt)ms 마다 — 그 사이 도착하는 묵은 ACK가 연쇄 축소하는 것 차단
    Private RetransCount As Long
    Private LastStatLog As Long
    Private LastPing As Long

    ' ── 수신(순서 조립)
    Private Expected As UInteger
    Private ReadOnly OutOfOrder As New Dictionary(Of UInteger, Byte())
    Private PendingAcks As Integer
    Private LastAckSent As Long

    Private LastRecv As Long

    ' ── 연결별 스트림
    Private ReadOnly Streams As New ConcurrentDictionary(Of Integer, P2PStream)
    Private NextStreamId As Integer = 1

    ' ── joiner: 로컬 수신 포트
    Private Listener As TcpListener
    Private mLocalPort As Integer

    Private mClosed As Integer  ' 0/1(Interlocked)
    Private PumpThread As Thread

    Public OnClosed As Action(Of P2PSession, String)

    Friend Sub New(endpoint As P2PEndpoint, t As ULong, remote As IPEndPoint, joiner As Boolean,
                   host As String, port As Integer, path As String)
        Ep = endpoint
        Tag = t
        mPeer = remote
        IsJoiner = joiner
        TargetHost = host
        TargetPort = port
        PathName = path
    End Sub

    ''' <summary>joiner 쪽 로컬 수신 포트(이 포트로 로컬 앱의 연결을 받는다). server는 0.</summary>
    Public ReadOnly Property LocalPort As Integer
        Get
            Return mLocalPort
        End Get
    End Property

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return mClosed <> 0
        End Get
    End Property

    Friend Sub Start()
        LastRecv = Clock.ElapsedMilliseconds
        If IsJoiner Then
            Listener = New TcpListener(IPAddress.Loopback, 0)
            Listener.Start()
            mLocalPort = CType(Listener.LocalEndpoint, IPEndPoint).Port
            Dim at As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "P2P-Accept"}
            at.Start()
        End If
        PumpThread = New Thread(AddressOf PumpLoop) With {.IsBackground = True, .Name = "P2P-Pump"}
        PumpThread.Start()
        P2PLog.Write("세션 시작 " & If(IsJoiner, "요청", "대기") & " 상대=" & mPeer.ToString() & " 경로=" & PathName &
              If(IsJoiner, " 로컬포트=" & mLocalPort, " 대상=" & TargetHost & ":" & TargetPort))
    End Sub

    ''' <summary>joiner에서 로컬 앱이 연결할 때마다 새 스트림을 연다(OPEN 프레임 전송).</summary>
    Private Sub AcceptLoop()
        Do While mClosed = 0
            Dim sock As Socket
            Try
                sock = Listener.AcceptSocket()
            Catch ex As Exception
                Exit Do
            End Try
            Try
                sock.NoDelay = True
                sock.ReceiveBufferSize = 65536
            Catch ex As Exception : End Try
            Dim id As Integer
            SyncLock Sync
                id = NextStreamId
                NextStreamId += 2
                If NextStreamId > 65000 Then NextStreamId = 1
            End SyncLock
            Dim s As New P2PStream(Me, id, sock)
            Streams(id) = s
            SendFrame(id, KOpen, Nothing, 0, 0)
            s.Start(Nothing, 0)
        Loop
    End Sub

    Friend Sub RemoveStream(id As Integer)
        Dim ignore As P2PStream = Nothing
        Streams.TryRemove(id, ignore)
    End Sub

    ''' <summary>스트림 프레임을 보냄. count=0이면 페이로드 없음(OPEN/FIN). 페이로드는 새 배열에 복사해 큐에 넣는다.</summary>
    Friend Sub SendFrame(id As Integer, kind As Byte, data As Byte(), offset As Integer, count As Integer)
        If mClosed <> 0 Then Return
        ' 배압: 보내기 큐가 차면 DATA를 쌓기 전에 잠시 대기(쓰기하는 로컬 워커 스레드를 막아 전송 속도 = 실제 처리량).
        If kind = KData Then
            Do While Interlocked.Read(SendQBytes) > HighWater AndAlso mClosed = 0
                Thread.Sleep(3)
            Loop
        End If
        Dim f(2 + count) As Byte
        f(0) = CByte(id And &HFF)
        f(1) = CByte((id >> 8) And &HFF)
        f(2) = kind
        If count > 0 Then Buffer.BlockCopy(data, offset, f, 3, count)
        SyncLock Sync
            SendQ.Enqueue(f)
            Interlocked.Add(SendQBytes, f.Length)
        End SyncLock
    End Sub

    '======================= 수신 =======================

    Friend Sub OnPacket(kind As Byte, buf As Byte(), len As Integer, from As IPEndPoint)
        If mClosed <> 0 Then Return
        Dim now = Clock.ElapsedMilliseconds

        ' 락 밖에서 처리할 것: ACK / PONG / 빠른 재전송, 순서대로 모인 수신 프레임, 닫기
        Dim ack As Byte() = Nothing
        Dim pong As Byte() = Nothing
        Dim held As List(Of Byte()) = Nothing
        Dim fastRetx As List(Of Byte()) = Nothing
        Dim closeWhy As String = Nothing

        SyncLock Sync
            LastRecv = now
            If Not from.Equals(mPeer) Then
                P2PLog.Write("상대 주소 바뀜 " & mPeer.ToString() & " -> " & from.ToString())
                mPeer = from
            End If

            Select Case kind
                Case P2PWire.TData
                    If len < 17 Then Return
                    Dim seq = BitConverter.ToUInt32(buf, 10)
                    Dim plen = len - 10 - 4
                    Dim needImmediateAck = False
                    If seq = Expected Then
                        held = New List(Of Byte())
                        Dim d(plen - 1) As Byte
                        Buffer.BlockCopy(buf, 14, d, 0, plen)
                        held.Add(d)
                        Expected += 1UI
                        Dim nxt As Byte() = Nothing
                        Do While OutOfOrder.TryGetValue(Expected, nxt)
                            OutOfOrder.Remove(Expected)
                            held.Add(nxt)
                            Expected += 1UI
                        Loop
                        If OutOfOrder.Count > 0 Then needImmediateAck = True ' 아직 빈 칸 있음 → 남은 것 채우도록 즉시 ACK
                    ElseIf seq > Expected AndAlso seq - Expected < 16384UI Then
                        If Not OutOfOrder.ContainsKey(seq) Then
                            Dim od(plen - 1) As Byte
                            Buffer.BlockCopy(buf, 14, od, 0, plen)
                            OutOfOrder(seq) = od
                        End If
                        needImmediateAck = True ' 순서 어긋남 → 빠진 번호를 즉시 알림(빠른 복구)
                    Else
                        needImmediateAck = True ' 이미 받은 것(중복) → 상대가 진행할 수 있게 알림
                    End If
                    ' ACK는 묶어서(2패킷마다) 보낸다(최대 10ms 지연). 단 빈 칸이 있거나 중복이면 즉시.
                    PendingAcks += 1
                    If needImmediateAck OrElse PendingAcks >= 2 Then
                        ack = BuildAck() : PendingAcks = 0 : LastAckSent = now
                    End If

                Case P2PWire.TAck
                    If len < 22 Then Return
                    Dim baseSeq = BitConverter.ToUInt32(buf, 10)
                    Dim bits = BitConverter.ToUInt64(buf, 14)
                    fastRetx = ProcessAck(baseSeq, bits, now)

                Case P2PWire.TPing
                    If len >= 18 Then
                        pong = P2PWire.Make(P2PWire.TPong, Tag, 8)
                        Buffer.BlockCopy(buf, 10, pong, 10, 8)
                    End If

                Case P2PWire.TPong
                    If len >= 18 Then
                        Dim pingMs = BitConverter.ToInt64(buf, 10)
                        If pingMs <= now Then RttSample(now - pingMs)
                    End If

                Case P2PWire.TClose ' BYE
                    closeWhy = "상대가 연결을 닫음"
            End Select
        End SyncLock

        ' ── 락 밖 처리
        If ack IsNot Nothing Then Ep.SendRaw(ack, from)
        If pong IsNot Nothing Then Ep.SendRaw(pong, from)
        If fastRetx IsNot Nothing Then
            For Each d In fastRetx
                Ep.SendRaw(d, from)
            Next
        End If
        If held IsNot Nothing Then
            For Each d In held
                HandleFrame(d)
            Next
        End If
        If closeWhy IsNot Nothing Then Close(closeWhy, False)
    End Sub

    ''' <summary>ACK 처리: 확인된 패킷을 Unacked에서 제거 + 큐 지연에 따른 혼잡 창 조절 +
    ''' SACK 구멍 앞에서 세 번 건너뛰어진 패킷을 빠른 재전송(반환).</summary>
    Private Function ProcessAck(cum As UInteger, bits As ULong, now As Long) As List(Of Byte())
        Dim acked As Integer = 0
        Dim cumTodo As New List(Of UInteger)
        ' 누적 한도 밑(이미 도착 확정) 항목
        For Each kv In Unacked
            If kv.Key >= cum Then Exit For
            cumTodo.Add(kv.Key)
        Next
        ' 비트맵으로 따로 도착이 확인된 항목
        For i = 0 To 63
            If (bits And (1UL << i)) <> 0UL Then
                Dim s As ULong = cum + 1UL + CULng(i)
                If s <= UInteger.MaxValue Then
                    Dim useq = CUInt(s)
                    If Unacked.ContainsKey(useq) Then cumTodo.Add(useq)
                End If
            End If
        Next

        For Each sq In cumTodo
            Dim pkt As OutPkt = Nothing
            If Unacked.TryGetValue(sq, pkt) Then
                If pkt.Retries = 0 Then RttSample(now - pkt.FirstSent)
                Unacked.Remove(sq)
                acked += 1
            End If
        Next
        If acked > 0 Then
            Dim qd = QueueDelayLevel()
            If qd = 2 Then
                ' 지연이 평소(최소 RTT)의 두 배 넘게 불어남 = 병목의 큐가 가득 참
                '   → 창을 15% 덜어 큐가 빠지게 한다. 최대 (srtt)ms 마다 1회.
                If now - LastShrink >= Math.Max(100.0, Srtt) Then
                    LastShrink = now
                    Cwnd = Math.Max(8.0, Cwnd * 0.85)
                    Ssthresh = Math.Max(8.0, Cwnd)
                End If
            ElseIf qd = 0 Then
                ' 지연이 최소 RTT 근처일 때만 창을 넓힌다(qd=1 구간은 동결).
                For i = 1 To acked
                    If Cwnd < Ssthresh Then Cwnd += 1 Else Cwnd += 1 / Cwnd ' slow start / CA
                Next
            End If
            If Cwnd > MaxCwnd Then Cwnd = MaxCwnd
        End If

        ' 상대가 받은 가장 뒤 번호 — 그 앞에서 아직 확인되지 않은 패킷은 건너뛰어진 것
        Dim hole As Long = -1
        For h As Integer = 63 To 0 Step -1
            If (bits And (1UL << h)) <> 0UL Then hole = CLng(cum) + 1 + h : Exit For
        Next
        If hole < 0 Then Return Nothing

        Dim fastRetx As List(Of Byte()) = Nothing
        For Each kv In Unacked
            If kv.Key >= hole Then Exit For
            Dim pkt = kv.Value
            pkt.SackSkips += 1
            If pkt.SackSkips >= 3 AndAlso Not pkt.FastDone Then
                pkt.FastDone = True ' 같은 패킷은 빠른 재전송을 한 번만
                pkt.Retries += 1
                pkt.Sent = now
                If fastRetx Is Nothing Then fastRetx = New List(Of Byte())
                fastRetx.Add(pkt.Data)
                OnLoss(now)
            End If
        Next
        Return fastRetx
    End Function

    ''' <summary>손실 반응: 창 절반. RTT 안에서 여러 번 손실이 나도 한 번만 줄인다.</summary>
    Private Sub OnLoss(now As Long)
        Dim runSrtt = If(Srtt > 0, Srtt, 200.0)
        If now - LastLoss < runSrtt Then Return
        LastLoss = now
        Ssthresh = Math.Max(8.0, Cwnd / 2)
        Cwnd = Ssthresh
    End Sub

    ''' <summary>큐 지연 수준(0=지연 없음, 1=살짝, 2=가파르게). 최소RTT(길 자체의 지연)의 배수로 본다.</summary>
    Private Function QueueDelayLevel() As Integer
        If Srtt < 0 OrElse MinRtt < 0 Then Return 0
        If Srtt > MinRtt * 2 + 60 Then Return 2
        If Srtt > MinRtt * 1.5 + 30 Then Return 1
        Return 0
    End Function

    Private Sub RttSample(r As Double)
        If r < 0 Then Return
        Dim nowMs = Clock.ElapsedMilliseconds
        ' 기본 RTT 추적: 더 작은 관측은 바로 채택하고, 30초 넘게 새 최소가 없으면
        ' 기록을 조금씩(최대 1.2배 + 2ms) 현재 관측 쪽으로 올려 경로 변화를 따라간다.
        If MinRtt < 0 OrElse r < MinRtt Then
            MinRtt = r : MinRttAt = nowMs
        ElseIf nowMs - MinRttAt > 30000 Then
            MinRtt = Math.Min(r, MinRtt * 1.2 + 2) : MinRttAt = nowMs
        End If

        If Srtt < 0 Then
            Srtt = r : RttVar = r / 2
        Else
            RttVar = 0.75 * RttVar + 0.25 * Math.Abs(Srtt - r)
            Srtt = 0.875 * Srtt + 0.125 * r
        End If
        Rto = Math.Max(150, Math.Min(3000, Srtt + 4 * RttVar + 30))
    End Sub

    ''' <summary>누적 ACK(Expected) + 이후 64개 수용 상태 비트맵으로 ACK 패킷 생성.</summary>
    Private Function BuildAck() As Byte()
        Dim bits As ULong = 0
        ' 대부분 빈 상태이므로, 도착분 사전을 훑으며 해당 오프셋만 비트로 표시한다.
        For Each k In OutOfOrder.Keys
            If k > Expected Then
                Dim off = k - Expected - 1UI
                If off < 64UI Then bits = bits Or (1UL << CInt(off))
            End If
        Next
        Dim a = P2PWire.Make(P2PWire.TAck, Tag, 12)
        Buffer.BlockCopy(BitConverter.GetBytes(Expected), 0, a, 10, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(bits), 0, a, 14, 8)
        Return a
    End Function

    ''' <summary>수신 스트림 프레임 처리. server에 KOpen이 오면 실제 대상으로 연결.</summary>
    Private Sub HandleFrame(f As Byte())
        If f.Length < 3 Then Return
        Dim id = CInt(f(0)) Or (CInt(f(1)) << 8)
        Dim kind = f(2)
        Select Case kind
            Case KOpen
                If IsJoiner Then Return ' joiner는 OPEN을 받지 않음(항상 joiner가 시작)
                Dim s As New P2PStream(Me, id, Nothing)
                Streams(id) = s
                s.Start(TargetHost, TargetPort) ' server: 자기 네트워크에서 대상에 TCP 연결
            Case KData
                Dim s As P2PStream = Nothing
                If Streams.TryGetValue(id, s) Then s.EnqueueWrite(f, 3, f.Length - 3)
            Case KFin
                Dim s As P2PStream = Nothing
                If Streams.TryGetValue(id, s) Then s.CloseFromPeer()
        End Select
    End Sub

    ''' <summary>송신 펌프: 타임아웃 재전송 + 새 DATA(혼잡 창 안) + 지연 ACK/PING + 죽음 감지 + 상태 로그.
    ''' 보낼 패킷은 락 안에서 모아 두었다가 락 밖에서 한꺼번에 내보낸다.</summary>
    Private Sub PumpLoop()
        Dim out As New List(Of Byte()) ' 이번 틱에 내보낼 패킷들
        Do While mClosed = 0
            Dim whyClose As String = Nothing
            Dim infoMsg As String = Nothing
            out.Clear()
            Dim [to] As IPEndPoint
            SyncLock Sync
                [to] = mPeer
                Dim now = Clock.ElapsedMilliseconds
                ' ① 타임아웃 재전송
                Dim didRetrans As Boolean = False
                For Each kv In Unacked
                    Dim pkt = kv.Value
                    Dim rt = Math.Min(3000.0, Rto * (1 << Math.Min(pkt.Retries, 4)))
                    If now - pkt.Sent >= rt Then
                        pkt.Sent = now
                        pkt.Retries += 1
                        didRetrans = True
                        out.Add(pkt.Data)
                        If pkt.Retries > 30 Then whyClose = "상대가 응답하지 않음(재전송 한도)"
                        If out.Count >= 256 Then Exit For ' 한 번에 모을 상한
                    End If
                Next
                If didRetrans Then OnLoss(now)

                ' ② 혼잡 창/배압 안의 새 DATA
                Do While SendQ.Count > 0 AndAlso Unacked.Count < CInt(Cwnd) AndAlso out.Count < 512
                    Dim d = SendQ.Dequeue()
                    Interlocked.Add(SendQBytes, -d.Length)
                    Dim frame = P2PWire.Make(P2PWire.TData, Tag, 4 + d.Length)
                    Buffer.BlockCopy(BitConverter.GetBytes(NextSeq), 0, frame, 10, 4)
                    Buffer.BlockCopy(d, 0, frame, 14, d.Length)
                    Unacked(NextSeq) = New OutPkt With {.Data = frame, .Sent = now, .FirstSent = now}
                    NextSeq += 1UI
                    out.Add(frame)
                Loop

                ' ③ 묶여 있던 ACK(10ms 넘게 기다렸으면 보냄)
                If PendingAcks > 0 AndAlso now - LastAckSent >= 10 Then
                    out.Add(BuildAck()) : PendingAcks = 0 : LastAckSent = now
                End If
                ' ④ PING(≈2초마다)
                If now - LastPing >= 2000 Then
                    Dim pg = P2PWire.Make(P2PWire.TPing, Tag, 8)
                    Buffer.BlockCopy(BitConverter.GetBytes(now), 0, pg, 10, 8)
                    out.Add(pg) : LastPing = now
                End If
                ' ⑤ 죽음 감지
                If now - LastRecv > DeadMs Then whyClose = "상대에게서 " & DeadMs \ 1000 & "초 동안 응답 없음"
                If didRetrans Then RetransCount += 1 : OnLoss(now)
                ' ⑥ 상태 진단 로그(30초에 한 번)
                If now - LastStatLog >= 30000 Then
                    LastStatLog = now
                    infoMsg = "상태 창=" & CInt(Cwnd) & " 미확인=" & Unacked.Count &
                              " 대기열=" & (Interlocked.Read(SendQBytes) \ 1024) & "KB 왕복=" & CInt(Srtt) &
                              "ms 최소=" & CInt(MinRtt) & "ms 재전송회=" & RetransCount &
                              " 보낸번호=" & NextSeq & " 받은번호=" & Expected
                End If
            End SyncLock

            ' 락 밖에서 한꺼번에 전송
            For Each p In out
                Ep.SendRaw(p, [to])
            Next
            If infoMsg IsNot Nothing Then P2PLog.Write(infoMsg)
            If whyClose IsNot Nothing Then
                Close(whyClose, True)
                Exit Do
            End If
            ' 많이 보냈으면 바로 다음 틱, 아니면 5ms 쉰다.
            Thread.Sleep(If(out.Count >= 256, 0, 5))
        Loop
    End Sub

    ''' <summary>세션을 닫는다. 상대에게 BYE를 보내고 모든 스트림을 닫는다. reason은 닫는 이유.</summary>
    Public Sub Close(reason As String)
        Close(reason, True)
    End Sub

    Private Sub Close(reason As String, notifyPeer As Boolean)
        If Interlocked.Exchange(mClosed, 1) <> 0 Then Return
        If notifyPeer Then
            Dim bye = P2PWire.Make(P2PWire.TClose, Tag, 0)
            Ep.SendRaw(bye, mPeer)
            Ep.SendRaw(bye, mPeer) ' 손실을 고려해 한 번 더
        End If
        Try
            If Listener IsNot Nothing Then Listener.Stop()
        Catch ex As Exception : End Try
        For Each st In Streams.Values
            st.CloseLocal(False)
        Next
        Ep.RemoveSession(Me)
        P2PLog.Write("세션 끝 (" & reason & ")")
        Dim handler = OnClosed
        If handler IsNot Nothing Then
            Try
                handler(Me, reason)
            Catch ex As Exception : End Try
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close("끝냄", True)
    End Sub

    ''' <summary>전송했고 아직 확인을 못 받은 패킷.</summary>
    Private Class OutPkt
        Public Data As Byte()
        Public Sent As Long
        Public FirstSent As Long
        Public Retries As Integer
        Public SackSkips As Integer ' SACK 구멍 앞에서 건너뛰어진 횟수(3 → 빠른 재전송)
        Public FastDone As Boolean ' 빠른 재전송을 이미 한 번 했음
    End Class
End Class
