' Connects a viewing PC to a sharing PC: the sharing side registers with the matchmaking server
' and answers requests, and the viewing side asks the server for its partner, then both punch and
' open a session. P2PWaiter runs a background loop that registers, then sends keepalives, while
' its endpoint calls OnPeer when a request arrives. P2PJoin.Connect asks the server by public IP
' and id, then punches the returned candidates. Both sides share BuildCandidates and PathOf,
' acknowledge the request id with "pack" and report the outcome with "res". After a punch
' succeeds, each side builds the session, calls AddSession, then EndPunch, then Start.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>화면 공개(피어)PC. 주선 서버에 대기 등록하고 요청을 받으면 펀칭해 세션을 연다</summary>
Public NotInheritable Class P2PWaiter
    Implements IDisposable

    ''' <summary>
    ''' Private, so Start is the only way to get a waiter, and each waiter comes with its own run
    ''' thread.
    ''' </summary>
    Private Sub New(waiterId As String, appName As String, host As String, port As Integer)
        Id = waiterId
        App = appName
        DestHost = host
        DestPort = port
    End Sub

    ''' <summary>
    ''' Returns Nothing when P2P is disabled or starting fails, so callers must check for Nothing;
    ''' the thread is a background thread and does not keep the process alive.
    ''' </summary>
    Public Shared Function Start(waiterId As String, appName As String,
                                 targetHost As String, targetPort As Integer) As P2PWaiter
        Try
            If Not P2PConfig.Enabled Then Return Nothing
            Dim w As New P2PWaiter(waiterId, appName, targetHost, targetPort)
            w.RunThread = New Thread(AddressOf w.Run) With {.IsBackground = True, .Name = "P2P-Waiter"}
            w.RunThread.Start()
            Return w
        Catch ex As Exception
            P2PLog.Write("대기 시작 실패: " & ex.Message)
            Return Nothing
        End Try
    End Function

    Public ReadOnly Id As String
    Private ReadOnly App As String
    Private ReadOnly DestHost As String, DestPort As Integer
    Private Ep As P2PEndpoint
    Private RunThread As Thread
    ''' <summary>
    ''' Set by Stop on the caller's thread and read by the run loop; WakeUp lets Stop cut short the
    ''' loop's wait.
    ''' </summary>
    Private Stopping As Boolean
    Private ReadOnly WakeUp As New ManualResetEventSlim(False)
    ''' <summary>
    ''' Keys are request ids already handled, so a retransmitted request is acknowledged but not
    ''' punched again; the whole set is cleared past 200 entries, after which an old id would be
    ''' accepted again.
    ''' </summary>
    Private ReadOnly SeenPids As New ConcurrentDictionary(Of String, Long)

    ''' <summary>서버에 등록됐는지 — 화면 공개 진행창이 이 성질을 감시한다</summary>
    Public Property Registered As Boolean
    ''' <summary>서버가 보는 이 공유기의 공인 주소</summary>
    Public Property PublicAddress As String = ""
    ''' <summary>세션이 열리면 알림 — 인자는 경로(같은 공유기 안 PC 대 PC/인터넷 경유 PC 대 PC)</summary>
    Public OnSessionOpened As Action(Of String)
    ''' <summary>펀칭 실패 시 알림 — 화면 공개 트레이에 안내 풍선</summary>
    Public OnPunchFailed As Action(Of String)

    ''' <summary>
    ''' Each pass does one step: build an endpoint if there is none or it closed, register if not
    ''' registered, otherwise send a keepalive. Each failure sets pause (seconds) before throwing,
    ''' so the catch only logs and the shared wait below applies; last keeps a repeated identical
    ''' error from being logged every pass.
    ''' </summary>
    Private Sub Run()
        Dim last As String = Nothing
        ' Keepalive period in seconds, used until the server supplies its own in the registration
        ' reply.
        Dim interval As Integer = 20
        While Not Stopping
            Dim pause As Integer = interval
            Try
                ' A new endpoint means a new local port, so registration is reset and redone with
                ' the new private address list.
                If Ep Is Nothing OrElse Ep.IsClosed Then
                    ' 서버 주소 해석 실패는 네트워크 문제 — 끈질기게 재시도한다
                    Dim sv = P2PConfig.ResolveServer()
                    If sv Is Nothing Then
                        pause = 60
                        Throw New Exception("주선 서버 주소를 찾지 못함 (" & P2PConfig.Host & ")")
                    End If
                    Ep = New P2PEndpoint(sv)
                    Ep.OnPeer = AddressOf OnPeer
                    Registered = False
                End If

                If Not Registered Then
                    ' The lan entry advertises this PC's private addresses with the endpoint's
                    ' local port, so a joiner behind the same router can try them.
                    Dim r = Ep.Request(New Object() {"t", "reg", "id", Id, "app", App, "v", "1",
                                                    "lan", P2PEndpoint.LanList(Ep.LocalPort)},
                                       1500, 3)
                    ' 등록 실패는 재시도할 가치가 있다 — 서버 일시 혼잡은 금방 풀린다
                    If r Is Nothing Then
                        pause = 30
                        Throw New Exception("주선 서버 응답 없음 (" & Ep.Server.ToString & ")")
                    End If
                    If P2PJson.Str(r, "t") <> "reg_ok" Then
                        pause = 60
                        Throw New Exception("등록 거절: " & P2PJson.Str(r, "code"))
                    End If
                    Registered = True
                    PublicAddress = P2PJson.Str(r, "pub")
                    ' The server's "ka" value is clamped to 5..60 seconds, with 20 as the fallback
                    ' passed in: ka=3 gives 5, ka=90 gives 60, ka=30 gives 30.
                    interval = Math.Max(5, Math.Min(60, P2PJson.Int(r, "ka", 20)))
                    pause = interval
                    P2PLog.Write("대기 등록 " & App & " id=" & Id & " 공인주소=" & PublicAddress &
                                " 대상=" & DestHost & ":" & DestPort)
                    ' Cleared so that a later failure with an already logged message is logged
                    ' again after a success.
                    last = Nothing
                Else
                    Dim r = Ep.Request(New Object() {"t", "ka", "id", Id}, 1500, 2)
                    If r Is Nothing Then
                        ' A lost keepalive drops registration, so the next pass re-registers after
                        ' 10 seconds.
                        Registered = False
                        pause = 10
                        Throw New Exception("주선 서버 응답 없음 (유지)")
                    End If
                    If P2PJson.Str(r, "t") = "ka_ok" Then
                        Dim pub As String = P2PJson.Str(r, "pub")
                        If pub <> PublicAddress Then
                            P2PLog.Write("공인 주소 바뀜 " & PublicAddress & " -> " & pub)
                            PublicAddress = pub
                        End If
                    Else
                        ' Any reply other than ka_ok means the server no longer holds this id;
                        ' pause 0 skips the wait and re-registers at once.
                        Registered = False
                        pause = 0
                    End If
                End If
            Catch ex As Exception
                If ex.Message <> last Then P2PLog.Write("대기: " & ex.Message)
                last = ex.Message
            End Try
            If pause > 0 Then
                ' Wait returns early when Stop sets WakeUp; Reset rearms it for the next pass.
                WakeUp.Wait(pause * 1000)
                WakeUp.Reset()
            End If
        End While
        Try
            ' Unregistering is a single short attempt and its errors are ignored, since the waiter
            ' is shutting down anyway.
            If Ep IsNot Nothing AndAlso Registered Then Ep.Request(New Object() {"t", "unreg", "id", Id}, 500, 1)
        Catch ex As Exception
        End Try
        Try
            If Ep IsNot Nothing Then Ep.Dispose()
        Catch ex As Exception
        End Try
        P2PLog.Write("대기 끝 id=" & Id)
    End Sub

    ' 수신 스레드에서 호출 — 즉시 처리
    Private Sub OnPeer(msg As Dictionary(Of String, Object))
        Try
            Dim pid As String = P2PJson.Str(msg, "pid")
            If pid.Length = 0 Then Return
            ' Copied to a local because Run may replace Ep on the other thread while this request
            ' is being handled.
            Dim cep = Ep
            If cep Is Nothing Then Return
            ' The acknowledgement goes out before the duplicate check, so every retransmission is
            ' acknowledged while only the first copy is punched.
            cep.SendServer(New Object() {"t", "pack", "pid", pid})
            ' 중복 요청(재전송)은 무시
            If Not SeenPids.TryAdd(pid, DateTime.UtcNow.Ticks) Then Return
            If SeenPids.Count > 200 Then SeenPids.Clear()

            ' Both sides get the same token from the server, so both derive the same tag for the
            ' punch and the session.
            Dim ptag As ULong = P2PWire.TagFromTok(P2PJson.Str(msg, "tok"))
            Dim lan As List(Of String) = P2PJson.StrList(msg, "lan")
            Dim cands = BuildCandidates(P2PJson.Str(msg, "pub"), lan)
            P2PLog.Write("요청 옴 pid=" & pid & " 상대=" & P2PJson.Str(msg, "pub") &
                        " 사설=" & String.Join(",", lan))
            Dim sw = Stopwatch.StartNew()
            ' Blocks this calling thread for up to 7 seconds while candidates are tried; Nothing
            ' means none answered.
            Dim win = cep.Punch(ptag, cands, 7000)
            Dim ms As Integer = CInt(sw.ElapsedMilliseconds)
            Dim pth As String = PathOf(win, lan)
            ' Sent on failure too, with path "none" from PathOf.
            cep.SendServer(New Object() {"t", "res", "pid", pid, "ok", win IsNot Nothing, "path", pth, "ms", ms})
            If win Is Nothing Then
                P2PLog.Write("펀칭 실패 pid=" & pid & " (" & ms & "ms)")
                Dim fail = OnPunchFailed
                If fail IsNot Nothing Then fail("공유기가 PC 대 PC 연결을 막았습니다")
                Return
            End If
            ' 피어 쪽 소켓에 세션을 직접 연결
            Dim sess As New P2PSession(cep, ptag, win, False, DestHost, DestPort, pth)
            cep.AddSession(sess)
            cep.EndPunch(ptag)
            sess.Start()
            P2PLog.Write("펀칭 성공 pid=" & pid & " 경로=" & pth & " 주소=" & win.ToString & " (" & ms & "ms)")
            ' The delegate is read once into a local, so a concurrent change cannot null it
            ' between the check and the call.
            Dim opened = OnSessionOpened
            If opened IsNot Nothing Then opened(pth)
        Catch ex As Exception
            P2PLog.Write("요청 처리 오류: " & ex.Message)
        End Try
    End Sub

    ''' <summary>후보 엔드포인트 — 공인 주소 먼저(인터넷 경유), 그 뒤 사설</summary>
    Friend Shared Function BuildCandidates(pub As String, lan As List(Of String)) As List(Of IPEndPoint)
        ' Public address first, then private ones; unparseable strings are dropped, and a private
        ' entry equal to an earlier one is skipped by value equality. If the public address and
        ' one private entry parse to the same endpoint, it appears once, in first place.
        Dim cands As New List(Of IPEndPoint)
        Dim p = P2PWire.ParseEndPoint(pub)
        If p IsNot Nothing Then cands.Add(p)
        For Each s As String In lan
            Dim cand = P2PWire.ParseEndPoint(s)
            If cand IsNot Nothing AndAlso Not cands.Contains(cand) Then cands.Add(cand)
        Next
        Return cands
    End Function

    ''' <summary>이긴 주소로 경로 이름 — 사설망 안이면 같은 공유기 안 PC 대 PC, 아니면 인터넷 경유 PC 대 PC</summary>
    Friend Shared Function PathOf(win As IPEndPoint, lan As List(Of String)) As String
        ' "lan" only when the winning endpoint equals one of the partner's advertised private
        ' endpoints; any other winner is "pub", and no winner is "none".
        If win Is Nothing Then Return "none"
        For Each s As String In lan
            Dim lanEp = P2PWire.ParseEndPoint(s)
            If lanEp IsNot Nothing AndAlso lanEp.Equals(win) Then Return "lan"
        Next
        Return "pub"
    End Function

    Public Sub [Stop]()
        ' Does not wait for the thread; unregistering and disposing the endpoint happen on the run
        ' thread after its current wait ends.
        Stopping = True
        WakeUp.Set()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub
End Class

''' <summary>화면을 보는 PC. 주선 서버를 거쳐 짝을 찾아 펀칭으로 세션을 연다</summary>
Public NotInheritable Class P2PJoin
    Implements IDisposable

    ''' <summary>
    ''' Connect reports failure through Ok and ErrorText instead of by exception; LocalPort comes
    ''' from the opened session.
    ''' </summary>
    Public Property Ok As Boolean
    Public Property ErrorText As String = ""
    Public Property LocalPort As Integer
    ''' <summary>경로 이름 — lan(같은 공유기 안) 또는 pub(인터넷 경유)</summary>
    Public Property PathName As String = ""

    Private Ep As P2PEndpoint
    Private Session As P2PSession

    ''' <summary>세션이 살아 있는지 — 통합 연결기의 성질이다</summary>
    Public ReadOnly Property IsAlive As Boolean
        Get
            ' True only after a successful Connect and until the session reports closed or Close
            ' resets Ok.
            Return Ok AndAlso Session IsNot Nothing AndAlso Not Session.IsClosed
        End Get
    End Property

    ''' <summary>경로 설명 — 연결 진행창에 보인다</summary>
    Public ReadOnly Property Description As String
        Get
            ' Any other value, including "none" or empty, shows the internet description.
            If PathName = "lan" Then Return "PC 대 PC 연결 (같은 사내망)"
            Return "PC 대 PC 연결 (주선 서버 경유 홀 펀칭)"
        End Get
    End Property

    ''' <summary>주선 서버에서 직접 짝을 찾고 펀칭하는 경로 — waiterId 는 서버가 준 값</summary>
    Public Shared Function Connect(waiterIp As String, waiterId As String, appName As String,
                                   Optional timeoutMs As Integer = 7000) As P2PJoin
        ' Created before the Try so the catch can fill in ErrorText; returns that happen before an
        ' endpoint exists skip Fail, since there is nothing to dispose.
        Dim j As New P2PJoin()
        Try
            If Not P2PConfig.Enabled Then
                j.ErrorText = "PC 대 PC 연결을 쓰지 않도록 설정됨"
                Return j
            End If
            Dim ip As IPAddress = Nothing
            ' Only IPv4 text is accepted; a null address is treated as empty and fails to parse.
            If Not IPAddress.TryParse(If(waiterIp, "").Trim, ip) OrElse ip.AddressFamily <> AddressFamily.InterNetwork Then
                j.ErrorText = "상대 공인 IP 가 올바르지 않음 (" & waiterIp & ")"
                Return j
            End If

            Dim sv = P2PConfig.ResolveServer()
            If sv Is Nothing Then
                j.ErrorText = "주선 서버 주소를 찾지 못함 (" & P2PConfig.Host & ")"
                Return j
            End If
            j.Ep = New P2PEndpoint(sv)
            Dim lan = P2PEndpoint.LanList(j.Ep.LocalPort)

            Dim r = j.Ep.Request(New Object() {"t", "join", "ip", ip.ToString, "id", waiterId, "app", appName,
                                               "v", "1", "lan", lan},
                                 1500, 3)
            If r Is Nothing Then
                j.ErrorText = "주선 서버가 응답하지 않음 (" & sv.ToString & ")"
                Return j.Fail()
            End If
            ' "err" maps known codes to messages, "peer" falls through to punching, and any other
            ' type is rejected.
            Select Case P2PJson.Str(r, "t")
                Case "err"
                    Select Case P2PJson.Str(r, "code")
                        Case "notfound"
                            j.ErrorText = "상대가 주선 서버에 대기 등록되어 있지 않음 (예전 버전이거나 대기 중이 아님)"
                        Case "rate"
                            j.ErrorText = "요청이 너무 잦음 (잠시 후 다시)"
                        Case Else
                            j.ErrorText = "주선 서버 거절: " & P2PJson.Str(r, "code")
                    End Select
                    Return j.Fail()
                Case "peer"
                    ' 아래로 계속
                Case Else
                    j.ErrorText = "주선 서버 응답이 올바르지 않음 (" & P2PJson.Str(r, "t") & ")"
                    Return j.Fail()
            End Select

            Dim pid As String = P2PJson.Str(r, "pid")
            j.Ep.SendServer(New Object() {"t", "pack", "pid", pid})
            Dim ptag As ULong = P2PWire.TagFromTok(P2PJson.Str(r, "tok"))
            Dim peerLan = P2PJson.StrList(r, "lan")
            ' Uses the waiter's helpers so both sides order candidates and name the path the same
            ' way.
            Dim cands = P2PWaiter.BuildCandidates(P2PJson.Str(r, "pub"), peerLan)
            P2PLog.Write("짝 맺음 pid=" & pid & " 상대=" & P2PJson.Str(r, "pub") &
                         " 사설=" & String.Join(",", peerLan) & " id=" & waiterId)

            Dim sw = Stopwatch.StartNew()
            Dim win = j.Ep.Punch(ptag, cands, timeoutMs)
            Dim ms As Integer = CInt(sw.ElapsedMilliseconds)
            j.PathName = P2PWaiter.PathOf(win, peerLan)
            j.Ep.SendServer(New Object() {"t", "res", "pid", pid, "ok", win IsNot Nothing, "path", j.PathName, "ms", ms})
            If win Is Nothing Then
                j.ErrorText = "공유기가 PC 대 PC 연결을 막음 (" & ms & "ms)"
                P2PLog.Write("펀칭 실패 pid=" & pid & " (" & ms & "ms)")
                Thread.Sleep(100)
                Return j.Fail()
            End If

            j.Session = New P2PSession(j.Ep, ptag, win, True, Nothing, 0, j.PathName)
            j.Ep.AddSession(j.Session)
            j.Ep.EndPunch(ptag)
            j.Session.Start()
            ' Only set on success; on failure it stays 0.
            j.LocalPort = j.Session.LocalPort
            j.Ok = True
            P2PLog.Write("펀칭 성공 pid=" & pid & " 경로=" & j.PathName & " 주소=" & win.ToString & " (" & ms & "ms)")
            Return j
        Catch ex As Exception
            j.ErrorText = "PC 대 PC 연결 오류: " & ex.Message
            P2PLog.Write(j.ErrorText)
            Return j.Fail()
        End Try
    End Function

    ''' <summary>여러 번 시도해 붙는 첫 경로와, 그 경로로 연 세션을 준다 — 공유기가 일부를 막아도 성공한다</summary>
    Public Shared Function ConnectBest(waiterIp As String, waiterId As String, appName As String,
                                       Optional count As Integer = 3,
                                       Optional timeoutMs As Integer = 6000) As P2PJoin
        ' A count of 1 or less is a single plain attempt.
        If count <= 1 Then Return Connect(waiterIp, waiterId, appName, timeoutMs)
        Dim tasks As New List(Of Task(Of P2PJoin))
        ' Each attempt has its own endpoint and server request; starts are spaced 150 ms apart, so
        ' three attempts start at about 0, 150 and 300 ms.
        For i As Integer = 0 To count - 1
            If i > 0 Then Thread.Sleep(150)
            tasks.Add(Task.Run(Function() Connect(waiterIp, waiterId, appName, timeoutMs)))
        Next
        Dim win As P2PJoin = Nothing, failed As P2PJoin = Nothing
        While tasks.Count > 0
            ' Waits for whichever attempt finishes next; the first one with Ok ends the loop and
            ' the rest stay in tasks.
            Dim gi As Integer = Task.WaitAny(tasks.ToArray())
            Dim t = tasks(gi)
            tasks.RemoveAt(gi)
            Dim res As P2PJoin = Nothing
            Try
                res = t.Result
            Catch ex As Exception
                ' 이 시도의 예외는 삼킨다 — 다른 후보로 갈린다
            End Try
            If res Is Nothing Then Continue While
            If res.Ok Then
                win = res
                Exit While
            ElseIf failed Is Nothing OrElse res.ErrorText.IndexOf("공유기", StringComparison.Ordinal) < 0 Then
                failed = res
            End If
        End While
        For Each t In tasks
            ' Unfinished attempts are left to run; when one ends, its result is disposed, so a
            ' late success does not leave a second session open.
            t.ContinueWith(Sub(z)
                               Try
                                   If z.Result IsNot Nothing Then z.Result.Dispose()
                               Catch ex As Exception
                               End Try
                           End Sub)
        Next
        If win IsNot Nothing Then
            P2PLog.Write("동시 " & count & "번 시도 중 연결됨 경로=" & win.PathName)
            Return win
        End If
        ' Only when no attempt produced a result object at all.
        If failed Is Nothing Then failed = New P2PJoin() With {.ErrorText = "PC 대 PC 연결 실패"}
        Return failed
    End Function

    ''' <summary>
    ''' Keeps ErrorText for the caller but releases the endpoint, so a failed join holds no socket.
    ''' </summary>
    Private Function Fail() As P2PJoin
        Ok = False
        Try
            If Ep IsNot Nothing Then Ep.Dispose()
        Catch ex As Exception
        End Try
        If ErrorText.Length > 0 Then P2PLog.Write("요청 실패: " & ErrorText)
        Return Me
    End Function

    Public Sub Close()
        Try
            ' The session is closed before its endpoint is disposed; Ok is reset last so IsAlive
            ' reports false.
            If Session IsNot Nothing Then Session.Close("끝냄")
        Catch ex As Exception
        End Try
        Try
            If Ep IsNot Nothing Then Ep.Dispose()
        Catch ex As Exception
        End Try
        Ok = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub
End Class
