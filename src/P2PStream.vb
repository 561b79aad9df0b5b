Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' P2P 세션 안의 논리 연결(스트림) 1개 = 양끝에서 종단되는 TCP 연결.
''' joiner 쪽: 로컬 앱이 connect한 로컬 TCP를 소켓으로 받아 reader가 읽어 세션에 밀어 넣는다.
''' server 쪽: 세션에서 온 데이터를 writer가 실제 대상(HOST:PORT)에 TCP 연결해 보낸다.
''' data는 바이트 스트림 그대로(세그먼트 경계 무시)이므로 어느 쪽 write조각이 어떤 send와 매칭되든 상관없다.
''' </summary>
Friend NotInheritable Class P2PStream

    Private ReadOnly Owner As P2PSession
    Public ReadOnly Id As Integer
    Private Sock As Socket
    Private ReadOnly WriteQ As New BlockingCollection(Of Byte())(New ConcurrentQueue(Of Byte()))
    Private mClosed As Integer ' 0/1
    Private QueuedBytes As Long ' WriteQ에 쌓인 바이트 수(원자, 상한 안전장치)

    Public Sub New(o As P2PSession, streamId As Integer, s As Socket)
        Owner = o
        Id = streamId
        Sock = s
    End Sub

    ''' <summary>writer/reader 스레드 시작. 소켓이 없으면(server 쪽) writer가 connectHost에 TCP 연결한 뒤 write를 시작한다.</summary>
    Public Sub Start(connectHost As String, connectPort As Integer)
        Dim at As New Thread(Sub() WriterLoop(connectHost, connectPort)) With {.IsBackground = True, .Name = "P2P-W" & Id}
        at.Start()
        If Sock IsNot Nothing Then StartReader()
    End Sub

    Private Sub StartReader()
        Dim rt As New Thread(AddressOf ReaderLoop) With {.IsBackground = True, .Name = "P2P-R" & Id}
        rt.Start()
    End Sub

    ''' <summary>드레인되는 큐를 대상에 쓴다. server는 먼저 대상 TCP에 연결한다.</summary>
    Private Sub WriterLoop(connectHost As String, connectPort As Integer)
        Try
            If Sock Is Nothing Then
                Dim ip As IPAddress = Nothing
                If Not IPAddress.TryParse(If(connectHost, ""), ip) Then ip = If(String.IsNullOrEmpty(connectHost), IPAddress.Loopback,
                    Array.Find(Dns.GetHostAddresses(connectHost), Function(a) a.AddressFamily = AddressFamily.InterNetwork))
                Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {
                    .NoDelay = True, .ReceiveBufferSize = 65536}
                s.Connect(New IPEndPoint(ip, connectPort))
                Sock = s
                If mClosed <> 0 Then s.Close() : Return
                StartReader() ' 소켓이 생긴 뒤에야 대상에서 오는 데이터를 읽기 시작한다
            End If
            For Each b In WriteQ.GetConsumingEnumerable()
                Interlocked.Add(QueuedBytes, -b.Length)
                ' 실제 소켓 버퍼에 밀어 넣는다(블로킹 소켓이라 송신 버퍼가 가득 차면 멈춰서 기다림 → 자연스러운 배압).
                Dim off = 0
                Do While off < b.Length
                    Dim sent = Sock.Send(b, off, b.Length - off, SocketFlags.None)
                    If sent <= 0 Then Throw New SocketException(10054)
                    off += sent
                Loop
            Next
            ' WriteQ가 닫혔고 다 보냈다 → 정상 종료
            CloseLocal(False)
        Catch ex As Exception
            If mClosed = 0 Then P2PLog.Write("스트림 " & Id & " 쓰기 끝: " & ex.Message)
            CloseLocal(True)
        End Try
    End Sub

    Private Sub ReaderLoop()
        Dim buf(P2PSession.MaxChunk - 1) As Byte
        Try
            Do
                Dim n = Sock.Receive(buf)
                If n <= 0 Then Exit Do ' 정상 종료(로컬 앱이 EOF)
                Owner.SendFrame(Id, P2PSession.KData, buf, 0, n)
            Loop
        Catch ex As Exception
            ' 로컬 소켓 에러 → 종료
        End Try
        CloseLocal(True)
    End Sub

    ''' <summary>세션의 수신 처리(스레드)에서 호출된다. WriteQ 크기 상한이 넘으면 연결을 끊어 메모리 폭주를 막는다.</summary>
    Public Sub EnqueueWrite(f As Byte(), offset As Integer, count As Integer)
        If mClosed <> 0 OrElse count <= 0 Then Return
        If Interlocked.Read(QueuedBytes) > 256 * 1024 * 1024 Then
            CloseLocal(True) : Return
        End If
        Dim a(count - 1) As Byte
        Buffer.BlockCopy(f, offset, a, 0, count)
        Try
            WriteQ.Add(a)
            Interlocked.Add(QueuedBytes, count)
        Catch ex As InvalidOperationException : End Try ' 이미 CompleteAdding됨
    End Sub

    ''' <summary>상대쪽 FIN 수신: 큐를 닫아 writer가 남은 데이터를 다 쓴 뒤 끝내게 한다.
    ''' 아직 소켓이 없고 보낼 데이터도 없으면 바로 닫는다.</summary>
    Public Sub CloseFromPeer()
        Try : WriteQ.CompleteAdding() : Catch ex As Exception : End Try
        If Sock Is Nothing AndAlso WriteQ.Count = 0 Then CloseLocal(False)
    End Sub

    ''' <summary>양쪽(로컬 소켓/큐/스레드)을 닫는다. notifyPeer면 FIN을 상대에 보낸다.</summary>
    Public Sub CloseLocal(notifyPeer As Boolean)
        If Interlocked.Exchange(mClosed, 1) <> 0 Then Return
        If notifyPeer Then Owner.SendFrame(Id, P2PSession.KFin, Nothing, 0, 0)
        Owner.RemoveStream(Id)
        Try : WriteQ.CompleteAdding() : Catch ex As Exception : End Try
        Dim s = Sock
        If s IsNot Nothing Then
            Try : s.Shutdown(SocketShutdown.Both) : Catch ex As Exception : End Try
            Try : s.Close() : Catch ex As Exception : End Try
        End If
    End Sub

End Class
