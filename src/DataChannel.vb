' Multiplexes text messages, data chunks and keep-alive pings over one TCP socket using
' length-prefixed frames, and reports received frames and closure on the UI thread. A channel
' exists only after a token handshake: AcceptAsync answers a matching hello on an accepted socket,
' while ConnectAsync dials out and sends the hello itself. Either way the finished channel, or
' Nothing, goes to the done callback. Start then runs a reader thread, a writer thread draining
' the outgoing queue, and a ping timer. Sends only enqueue, and Close tears everything down
' exactly once.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>JRemote 연결에 사이드로 붙는 정식 데이터 통로 — 진짜 TCP 1개를 텍스트/데이터
''' 프레임으로 다중화한다(명세 20장). 이것이 "내 JRemote" — JRemote의 제어/화면 채널과
''' 독립적이라 우리 메시지·파일·스트림이 전부 여기를 탄다.
''' 프레이밍: [4바이트 LE 길이][1바이트 종류][body]. 종류 1=텍스트, 2=데이터.
''' 데이터 body = [id 8바이트][seq 8바이트][바이트].
''' 조립 시점: 사이드 접속 직후 핸드셰이크(token) 1회 → "완성된 연결 = 통로 준비됨".</summary>
Public Class DataChannel
    Implements IDisposable

    ''' <summary>
    ''' Frame kinds, stored in the byte after the length. The reader ignores any kind it does not
    ''' handle, which is how pings get dropped.
    ''' </summary>
    Private Const KindText As Byte = 1
    Private Const KindData As Byte = 2
    Private Const KindPing As Byte = 3              ' 내용 없는 유지용 프레임(받는 쪽이 버림)
    ''' <summary>
    ''' Upper bound on the length field (kind byte plus body) that ReadFrame accepts. A larger
    ''' announced length ends the connection instead of being allocated.
    ''' </summary>
    Private Const MaxFrame As Integer = 8 * 1024 * 1024
    Private Const HelloPrefix As String = "ftx:dchello|"
    Private Const HelloOk As String = "ftx:dcok"

    Private ReadOnly mSock As Socket
    Private ReadOnly mStream As NetworkStream
    Private ReadOnly mInvoker As Control
    ''' <summary>
    ''' Fully encoded outgoing frames. Only WriteLoop writes them, so frames from different callers
    ''' never interleave on the wire.
    ''' </summary>
    Private ReadOnly mOut As New BlockingCollection(Of Byte())()
    ''' <summary>
    ''' 0 while open and 1 once Close has run; it is switched atomically in Close.
    ''' </summary>
    Private mClosed As Integer
    Private mPingTimer As Threading.Timer        ' 무통신 타임아웃(유령 연결·통로 탈락) 방지

    Public Event TextReceived(ByVal text As String)                  ' UI 스레드
    Public Event DataReceived(ByVal id As String, ByVal seq As Long, ByVal data As Byte()) ' UI 스레드
    Public Event Closed()                                            ' UI 스레드

    Private Sub New(ByVal sock As Socket, ByVal invoker As Control)
        mSock = sock
        mSock.NoDelay = True
        mSock.SendBufferSize = 262144
        mSock.ReceiveBufferSize = 262144
        ' The stream owns the socket, so disposing it in Close also closes the socket.
        mStream = New NetworkStream(mSock, True)   ' 소켓 Dispose 시 스트림도 닫힘
        mInvoker = invoker
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return mClosed = 0
        End Get
    End Property

    ' ===== 수신 측(사이드 = 서버): JRemote 리슨 소켓을 빌려 사이드 접속 + 핸드셰이크 =====
    ' JRemote 공개 API에는 리슨 속성이 없다. 그래서 **텍스트 프로토콜을 전혀 안 건드리고**,
    ' 뷰어 객체의 TcpListener 인스턴스 필드를 리플렉션으로 찾아 쓴다(스트림 탈취 아님 — 별도
    ' 리슨 소켓 공유). 그런 필드가 없으면 null → 호출 쪽이 BEGINLIVE 폴백.
    Public Shared Function FindViewerListener(ByVal viewer As Object) As TcpListener
        If viewer Is Nothing Then Return Nothing
        Try
            ' Only fields of the object's runtime type are searched. The first field holding a
            ' non-null listener wins, and any reflection error yields Nothing.
            For Each f As Reflection.FieldInfo In viewer.GetType().GetFields(
                Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                If f.FieldType Is GetType(TcpListener) Then
                    Dim l As TcpListener = TryCast(f.GetValue(viewer), TcpListener)
                    If l IsNot Nothing Then Return l
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>리슨 소켓에서 사이드 접속을 기다려(Pending → Accept) token 핸드셰이크가 맞으면
    ''' client 통로를 만든다. 리슨 소켓만 공유하므로 프로토콜을 건드리는 게 아니다.
    ''' 백그라운드로 돌고 결과는 invoker로 시그널한다.</summary>
    Public Shared Sub AcceptAsync(ByVal listener As TcpListener, ByVal token As String,
                                  ByVal timeoutMs As Integer, ByVal invoker As Control,
                                  ByVal done As Action(Of DataChannel))
        Dim th As New Threading.Thread(Sub()
            Dim result As DataChannel = Nothing
            Dim t As New Stopwatch()
            t.Start()
            Try
                ' 핸드셰이크가 맞지 않은 접속은 버리고, 남은 시간 안에서 곧바로 다시 건다.
                ' 이미 와 있는 접속만 받으므로, 시간이 다 되면 리슨 소켓에 걸어 둔 받기가 남지 않는다.
                While result Is Nothing AndAlso t.ElapsedMilliseconds < timeoutMs
                    If Not listener.Pending() Then
                        Threading.Thread.Sleep(20)
                        Continue While
                    End If
                    ' An exception here, for example from a stopped listener, ends the loop with
                    ' result Nothing.
                    Dim s As Socket = listener.AcceptSocket()
                    result = TryServerHandshake(s, token, invoker)
                End While
            Catch
            End Try
            ' Reports the outcome, Nothing on timeout or failure, but only if the invoker still
            ' has a live handle.
            Post(invoker, Sub() done(result))
        End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Shared Function TryServerHandshake(ByVal s As Socket, ByVal token As String,
                                               ByVal invoker As Control) As DataChannel
        Try
            ' Bounds the wait for the hello, so a silent connection stalls the accept loop for at
            ' most 5 seconds.
            s.ReceiveTimeout = 5000
            Dim k As Byte
            ' This temporary stream does not own the socket, so leaving it behind does not close
            ' s.
            Dim body As Byte() = ReadFrame(New NetworkStream(s, False), k)
            If k = KindText AndAlso Encoding.UTF8.GetString(body) = HelloPrefix & token Then
                ' 0 removes the receive timeout, which ReadLoop needs because traffic may pause
                ' between pings.
                s.ReceiveTimeout = 0
                Dim dc As New DataChannel(s, invoker)
                ' The reply is written synchronously before Start, so it reaches the client ahead
                ' of any queued frame.
                dc.WriteFrameNow(KindText, Encoding.UTF8.GetBytes(HelloOk))
                dc.Start()
                Return dc
            End If
        Catch
        End Try
        ' A mismatch or error closes the socket, and the accept loop then waits for another
        ' connection.
        Try
            s.Close()
        Catch
        End Try
        Return Nothing
    End Function

    ' ===== 연결 측(뷰어 = 클라이언트): 사이드 리스너에 접속 + token 핸드셰이크 =====
    Public Shared Sub ConnectAsync(ByVal host As String, ByVal port As Integer, ByVal token As String,
                                   ByVal invoker As Control, ByVal done As Action(Of DataChannel))
        Dim th As New Threading.Thread(Sub()
            Dim result As DataChannel = Nothing
            Dim s As Socket = Nothing
            Try
                s = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Dim ar = s.BeginConnect(host, port, Nothing, Nothing)
                ' Connecting gets 8 seconds. On timeout, the socket is closed below.
                If ar.AsyncWaitHandle.WaitOne(8000) Then
                    s.EndConnect(ar)
                    Dim ns As New NetworkStream(s, False)
                    WriteFrameTo(ns, KindText, Encoding.UTF8.GetBytes(HelloPrefix & token))
                    ' The timeout is set after the hello is sent, so it governs only the wait for
                    ' HelloOk.
                    s.ReceiveTimeout = 8000
                    Dim k As Byte
                    Dim body As Byte() = ReadFrame(ns, k)
                    If k = KindText AndAlso Encoding.UTF8.GetString(body) = HelloOk Then
                        s.ReceiveTimeout = 0
                        result = New DataChannel(s, invoker)
                        result.Start()
                    End If
                End If
            Catch
            End Try
            ' Closes the socket on every path that produced no channel, including a wrong reply.
            If result Is Nothing AndAlso s IsNot Nothing Then
                Try : s.Close() : Catch : End Try
            End If
            Post(invoker, Sub() done(result))
        End Sub)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub Start()
        ' Both loops call Close when they end, so a failure on either side shuts the whole
        ' channel.
        Dim rt As New Threading.Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "DataChannel.Read"}
        Dim wt As New Threading.Thread(AddressOf WriteLoop) With {.IsBackground = True, .Name = "DataChannel.Write"}
        rt.Start()
        wt.Start()
        ' 양쪽이 장기 유휴라도 통로가 죽은 것으로 오인해 끊지 않도록 주기적 핑(명세: 무신호 끊김은 명백할 때만).
        mPingTimer = New Threading.Timer(Sub() SendFrame(KindPing, New Byte() {}), Nothing, 15000, 15000)
    End Sub

    ' ===== 송신 (동기화) =====
    Public Sub SendText(ByVal text As String)
        SendFrame(KindText, Encoding.UTF8.GetBytes(text))
    End Sub

    Public Sub SendData(ByVal id As String, ByVal seq As Long, ByVal buf As Byte(), ByVal count As Integer)
        Dim idb(7) As Byte
        ' The id is padded with spaces or cut to exactly 8 characters, so "ab" becomes "ab" plus
        ' six spaces. The receiver trims the spaces off again.
        Array.Copy(Encoding.ASCII.GetBytes(id.PadRight(8).Substring(0, 8)), idb, 8)
        Dim seqb = BitConverter.GetBytes(seq)
        ' Body layout is 8 id bytes, then 8 seq bytes in machine byte order, then count bytes from
        ' buf.
        Dim frame(8 + 8 + count - 1) As Byte
        Buffer.BlockCopy(idb, 0, frame, 0, 8)
        Buffer.BlockCopy(seqb, 0, frame, 8, 8)
        Buffer.BlockCopy(buf, 0, frame, 16, count)
        SendFrame(KindData, frame)
    End Sub

    ''' <summary>
    ''' Number of encoded frames not yet written, showing how far the writer lags behind senders.
    ''' </summary>
    Public ReadOnly Property PendingFrames As Integer
        Get
            Return mOut.Count
        End Get
    End Property

    Private Sub SendFrame(ByVal kind As Byte, ByVal body As Byte())
        ' Sends after close are dropped silently. An Add that races with CompleteAdding throws,
        ' and that exception is swallowed.
        If mClosed <> 0 Then Return
        Dim f(4 + 1 + body.Length - 1) As Byte
        ' The length counts the kind byte plus the body, so a 2-byte body gives length 3 and a
        ' 7-byte frame.
        Buffer.BlockCopy(BitConverter.GetBytes(1 + body.Length), 0, f, 0, 4)
        f(4) = kind
        Buffer.BlockCopy(body, 0, f, 5, body.Length)
        Try
            mOut.Add(f)
        Catch
        End Try
    End Sub

    Private Sub WriteFrameNow(ByVal kind As Byte, ByVal body As Byte())
        WriteFrameTo(mStream, kind, body)
    End Sub

    Private Shared Sub WriteFrameTo(ByVal s As Stream, ByVal kind As Byte, ByVal body As Byte())
        ' Writes directly and flushes. It is used only during the handshake, before the writer
        ' thread runs.
        Dim hdr(4) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(1 + body.Length), 0, hdr, 0, 4)
        hdr(4) = kind
        s.Write(hdr, 0, 5)
        If body.Length > 0 Then s.Write(body, 0, body.Length)
        s.Flush()
    End Sub

    Private Shared Function ReadFrame(ByVal s As Stream, ByRef kind As Byte) As Byte()
        Dim lenb = ReadExact(s, 4)
        Dim len = BitConverter.ToInt32(lenb, 0)
        ' The kind byte is counted, so the length must be at least 1. The returned body excludes
        ' the kind byte and is empty when len is 1.
        If len < 1 OrElse len > MaxFrame Then Throw New IOException("bad frame")
        Dim body = ReadExact(s, len)
        kind = body(0)
        Dim p(len - 2) As Byte
        If len > 1 Then Buffer.BlockCopy(body, 1, p, 0, len - 1)
        Return p
    End Function

    Private Shared Function ReadExact(ByVal s As Stream, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            ' Read may return fewer bytes than asked, so it repeats until n bytes arrive. A return
            ' of 0 means the peer closed.
            Dim r = s.Read(b, got, n - got)
            If r <= 0 Then Throw New IOException("closed")
            got += r
        End While
        Return b
    End Function

    Private Sub ReadLoop()
        Try
            While mClosed = 0
                Dim kind As Byte
                Dim body As Byte() = ReadFrame(mStream, kind)
                ' Pings and unknown kinds fall through the Select and are discarded.
                Select Case kind
                    Case KindText
                        Dim t As String = Encoding.UTF8.GetString(body)
                        Post(mInvoker, Sub() RaiseEvent TextReceived(t))
                    Case KindData
                        ' Data frames shorter than the 16-byte id and seq header are dropped. A
                        ' frame of exactly 16 bytes yields an empty data array.
                        If body.Length >= 16 Then
                            Dim id As String = Encoding.ASCII.GetString(body, 0, 8).Trim()
                            Dim seq As Long = BitConverter.ToInt64(body, 8)
                            Dim data(body.Length - 17) As Byte
                            Buffer.BlockCopy(body, 16, data, 0, body.Length - 16)
                            Post(mInvoker, Sub() RaiseEvent DataReceived(id, seq, data))
                        End If
                End Select
            End While
        Catch ex As Exception
            ' Errors caused by our own Close are not logged, because mClosed is already 1 by then.
            If mClosed = 0 Then FileTransfer.Log("통로 읽기 끝남: " & ex.Message)
        End Try
        Close()
    End Sub

    Private Sub WriteLoop()
        Try
            ' Blocks while the queue is empty and ends once Close calls CompleteAdding.
            For Each f In mOut.GetConsumingEnumerable()
                mStream.Write(f, 0, f.Length)
            Next
        Catch ex As Exception
            If mClosed = 0 Then FileTransfer.Log("통로 쓰기 끝남: " & ex.Message)
        End Try
        Close()
    End Sub

    Public Sub Close()
        ' Only the first caller proceeds, so Closed is raised once even though both loops and the
        ' user may call this.
        If Threading.Interlocked.Exchange(mClosed, 1) <> 0 Then Return
        Try : mPingTimer?.Dispose() : Catch : End Try
        ' Completing the queue ends WriteLoop. Shutting down and disposing the socket makes
        ' ReadLoop's blocked Read fail.
        Try : mOut.CompleteAdding() : Catch : End Try
        Try : mSock.Shutdown(SocketShutdown.Both) : Catch : End Try
        Try : mStream.Dispose() : Catch : End Try
        Post(mInvoker, Sub() RaiseEvent Closed())
    End Sub

    Private Shared Sub Post(ByVal invoker As Control, ByVal a As Action)
        Try
            ' BeginInvoke queues the action on the control's UI thread. Without a live handle the
            ' action is skipped, and any exception is swallowed.
            If invoker IsNot Nothing AndAlso invoker.IsHandleCreated AndAlso Not invoker.IsDisposed Then
                invoker.BeginInvoke(a)
            End If
        Catch
        End Try
    End Sub

    Public Shared Function NewToken() As String
        ' The token is 32 hex digits without hyphens.
        Return Guid.NewGuid().ToString("N")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class
