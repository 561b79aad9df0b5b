' Manages extra agents (guests) co-watching this screen. Each guest gets its own hidden
' screen-server control on the owner form, connected by direct TCP or, when P2P is enabled,
' through a peer link bridged to a loopback port. Commands reach HandlePrimaryMessage from the
' primary agent, or from the guest holding the host role while the primary is away, and add,
' remove or designate a successor. State reports go through SendToHost, which picks the primary or
' the host guest from PrimaryGone and the IsHost flags. PromoteHost only picks a new host when no
' joined host remains, and the form must set the delegate fields before messages arrive.
Imports System.Net

Public Class CoWatchHost
  Implements IDisposable

  ' ── 메인이 외부(폼)에서 꽂아주는 핵심 배선 ──
  ' SendToPrimary : 메인 H.P2PItem(상담원) 으로 메시지 송신
  ' ConnectFromMessage : 게스트에게 보낼 connectfrom:<상담원 확인번호> 문자열
  Public SendToPrimary As Action(Of String)
  Public ConnectFromMessage As Func(Of String)
  Public PrimaryName As Func(Of String)      ' 상담원 이름 (host 보고)
  Public MyPublicIp As Func(Of String)       ' 내 공인주소 (SB 분기용)

  ' 안내 로그 / 게스트 채팅 중계 / 마지막 게스트 떠남 / 계승자 변경
  Public Event Notice(ByVal text As String)
  Public Event GuestChat(ByVal name As String, ByVal text As String)
  Public Event LastAgentLeft()
  Public Event HostChanged()   ' 방장(host = true) 교체 — 메인은 관제 패널·헤더 갱신
  ' 방장이 보낸 파일 전송 메시지 ftx:... — 메인에 넘겨줘 전처리 후 재주입
  Public Event HostFileMessage(ByVal message As String)

  ''' <summary>
  ''' primary 가 부재중이면 메시지를 방장(host = true 고객)에게 보낸다.
  ''' 반환: primary 부재중이라 방장 경로로 처리했는가.
  ''' </summary>
  Public Function SendViaHost(ByVal text As String) As Boolean
    ' This returns True whenever the primary is away, even when no host guest is found and the
    ' text goes nowhere, so the caller treats the away state as handled.
    If Not PrimaryGone Then Return False
    Dim g = HostGuest()
    If g IsNot Nothing Then
      Try : g.Server.SendMessage(text) : Catch : End Try
    End If
    Return True
  End Function

  ''' <summary>
  ''' 부재중 primary 의 접속 단말기(방장 고객)가 실제 접속된 IP/포트를 돌려준다.
  ''' 반환: 사용 가능한 단말기가 있는가.
  ''' </summary>
  Public Function HostEndpoint(ByRef ip As String, ByRef port As Integer) As Boolean
    Dim g = HostGuest()
    ' ConnIp/ConnPort are filled by TryConnect; for a P2P-bridged guest they are the loopback
    ' address and the bridge's local port rather than the agent's own address.
    If Not PrimaryGone OrElse g Is Nothing OrElse g.ConnIp = "" OrElse g.ConnPort <= 0 Then Return False
    ip = g.ConnIp : port = g.ConnPort
    Return True
  End Function

  ' ── 현재 방장(host=true) 고객 ──
  Private PrimaryGone As Boolean
  ''' <summary>
  ''' This is consumed by the next PromoteHost and cleared there even when the named guest cannot
  ''' take over.
  ''' </summary>
  Private PreferredHost As String = ""   ' primary가 지정한 계승 전담자 이름 (승계 대기)

  ' ── 상태 ──
  Private ReadOnly Owner As Form
  Private ReadOnly P2PApp As String
  ''' <summary>
  ''' Keyed by agent name with ordinal comparison, so names differing only in case are separate
  ''' guests.
  ''' </summary>
  Private ReadOnly Guests As New Dictionary(Of String, Guest)(StringComparer.Ordinal)
  Private mDisposed As Boolean

  ''' <summary>
  ''' Joined becomes True only after a connection succeeds; Closing is set once and never reset,
  ''' which stops repeated removal and late async work for that guest.
  ''' </summary>
  Private Class Guest
    Public Name As String
    Public Mode As String    ' view | control
    Public Server As JRemote2.JRemoteServer2
    Public Link As P2PJoin
    Public Joined As Boolean
    Public Closing As Boolean
    Public ConnIp As String = ""    ' 이 단말기에 접속한 실제 IP
    Public ConnPort As Integer
    Public IsHost As Boolean   ' 방장 계승 지정
  End Class

  Public Sub New(ByVal owner As Form, ByVal p2pAppName As String)
    Me.Owner = owner
    Me.P2PApp = p2pAppName
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return Guests.Count
    End Get
  End Property

  ''' <summary>
  ''' 연결이 완료되어 닫히지 않은 게스트가 하나라도 있는가.
  ''' </summary>
  Public ReadOnly Property HasActiveGuests As Boolean
    Get
      Return Guests.Values.Any(Function(g) g.Joined AndAlso Not g.Closing)
    End Get
  End Property

  ''' <summary>
  ''' primary(상담원)가 자리를 비운 상태인가.
  ''' </summary>
  Public ReadOnly Property IsPrimaryGone As Boolean
    Get
      Return PrimaryGone
    End Get
  End Property

  Private Function HostGuest() As Guest
    ' Failed or removed guests are taken out of the dictionary, so only a live, joined guest can
    ' be found as host.
    Return Guests.Values.FirstOrDefault(Function(g) g.IsHost AndAlso g.Joined AndAlso Not g.Closing)
  End Function

  Private Function CurrentHostName() As String
    Dim hg = HostGuest()
    ' While the primary is away with a host, this is the host guest's name; otherwise it is the
    ' primary's name, or empty when the delegate is unset.
    If PrimaryGone AndAlso hg IsNot Nothing Then Return hg.Name
    Return If(PrimaryName Is Nothing, "", PrimaryName())
  End Function

  ''' <summary>
  ''' primary 가 "자리를 비운다" 명령을 보냈을 때 호출. 보고 있던 게스트가 없으면 무시(False).
  ''' 방장이 없으면 남은 게스트 중 계승자를 정한다.
  ''' </summary>
  Public Function PrimaryLeft() As Boolean
    ' With no active guests, PrimaryGone stays unchanged and the caller gets False.
    If Not HasActiveGuests Then Return False
    PrimaryGone = True
    PromoteHost()
    Return True
  End Function

  Public Sub PrimaryReturned()
    ' Clearing every IsHost makes HostGuest return Nothing, so SendToHost goes back to
    ' SendToPrimary; PreferredHost is left as it was.
    PrimaryGone = False
    For Each g In Guests.Values
      g.IsHost = False
    Next
  End Sub

  ''' <summary>
  ''' primary 부재중인데 방장(가상 primary) 공석이면 계승자를 정한다.
  ''' 우선순위: ① primary 가 지정한 PreferredHost ② 권한(control) 고객 ③ 보고 있는 아무 고객.
  ''' 승계한 고객에게 "promote/control" 을 보내 방장 권한과 제어 권한을 계승시킨다.
  ''' </summary>
  Private Sub PromoteHost()
    ' Example: guests A (view) and B (control) with PreferredHost "C" not in Guests: C is skipped,
    ' B wins because it has control, and A is told B's name.
    If Not PrimaryGone OrElse HostGuest() IsNot Nothing Then Return
    Dim succ As Guest = Nothing
    If PreferredHost <> "" AndAlso Guests.TryGetValue(PreferredHost, succ) Then
      If Not succ.Joined OrElse succ.Closing Then succ = Nothing
    End If
    PreferredHost = ""
    If succ Is Nothing Then succ = Guests.Values.FirstOrDefault(
      Function(g) g.Joined AndAlso Not g.Closing AndAlso g.Mode = "control")
    If succ Is Nothing Then succ = Guests.Values.FirstOrDefault(
      Function(g) g.Joined AndAlso Not g.Closing)
    If succ Is Nothing Then Return
    succ.IsHost = True
    succ.Mode = "control"
    RaiseEvent HostChanged()
    ' The server is switched to control before promote/control is sent; a failed send is swallowed
    ' and the guest still stays host.
    Try : succ.Server.IsControl = True : succ.Server.SendMessage(CoWatchProto.Build("promote", "control")) : Catch : End Try
    ' 계승으로 새 host 가 생기면 다른 게스트에게 그 사실을 알리고 그 계승자가 승계할 수
    ' 있게 "guest/<mode>/<새 host 이름>" 을 보낸다.
    For Each other In Guests.Values.ToList()
      If other Is succ OrElse Not other.Joined OrElse other.Closing Then Continue For
      Try : other.Server.SendMessage(CoWatchProto.Build("guest", other.Mode, succ.Name)) : Catch : End Try
      ' PrimaryGone is True here, so ReportState goes through SendToHost to the newly promoted
      ' host, telling it about each remaining guest.
      ReportState(other.Name, "joined", other.Mode)
    Next
  End Sub

  ' ── 게스트(상담원) → 메인 primary ──

  Private Sub SendToHost(ByVal text As String)
    Try
      ' primary 부재중이면 방장(가상 primary)에게 보낸다.
      If Not PrimaryGone Then
        ' Any exception is swallowed, and while the primary is away with no host the text is
        ' simply dropped.
        If SendToPrimary IsNot Nothing Then SendToPrimary(text)
      Else
        Dim g = HostGuest()
        If g IsNot Nothing Then g.Server.SendMessage(text)
      End If
    Catch : End Try
  End Sub

  ''' <summary>primary 가 보낸 co… 메시지 처리. cowatch 가 아니면 False.</summary>
  Public Function HandlePrimaryMessage(ByVal message As String) As Boolean
    ' Parse returning Nothing marks a non-co-watch message (False); an empty field list is
    ' consumed with nothing done. ph returns "" for missing fields.
    Dim mm = CoWatchProto.Parse(message)
    If mm Is Nothing Then Return False
    If mm.Length = 0 Then Return True
    Dim ph = Function(idx As Integer) If(idx < mm.Length, mm(idx), "")
    Select Case mm(0)
      Case "add" ' add/<종류>/<모드>/<이름>/<ip>/<port>/<내부ip>
        Dim portNo As Integer
        ' An empty name, or port text such as "abc", "0" or "70000", reports a failed state and
        ' still consumes the message.
        If ph(3) = "" OrElse Not Integer.TryParse(ph(5), portNo) OrElse portNo <= 0 OrElse portNo > 65535 Then
          ReportState(ph(3), "failed", "상담원 정보가 올바르지 않음") : Return True
        End If
        Dim ag As New CoWatchAgent With {
          .Kind = ph(1), .Name = ph(3), .Ip = ph(4), .Port = portNo, .LocalIp = ph(6)}
        ' Any mode text other than "control" becomes view.
        Dim mode = If(ph(2) = "control", "control", "view")
        AddGuest(ag, mode)
      Case "remove" ' remove/<이름>
        Dim g As Guest = Nothing
        ' Removal asked for by the primary sends end: to the guest and reports the result.
        If Guests.TryGetValue(ph(1), g) Then RemoveGuest(g, True, True)
      Case "handover" ' handover/<전담자이름> — primary가 직접 계승 전담자 지정
        ' The name is only recorded, not checked; it takes effect at the next PromoteHost.
        PreferredHost = ph(1)
    End Select
    Return True
  End Function

  ''' <summary>primary 의 채팅 입력을 게스트들에게 중계.</summary>
  Public Sub RelayPrimaryChat(ByVal text As String)
    ' Chat from the primary is not relayed while it is away; the primary's name falls back to a
    ' fixed default when the delegate is unset.
    If Guests.Count = 0 OrElse PrimaryGone Then Return
    Dim who = If(PrimaryName Is Nothing, "상담원", PrimaryName())
    SendToGuests(CoWatchProto.Build("chat", who, CoWatchProto.EncodeText(text)), Nothing)
  End Sub

  ''' <summary>고객(게스트) 의 채팅을 게스트들에게 중계.</summary>
  Public Sub BroadcastCustomerChat(ByVal text As String)
    ' The text is forwarded as-is, not wrapped in a chat message, to every joined guest.
    SendToGuests(text, Nothing)
  End Sub

  Private Sub SendToGuests(ByVal text As String, ByVal except As Guest)
    For Each g In Guests.Values.ToList()
      ' A copy is iterated because a send can lead to a guest being removed from the dictionary.
      If g Is except OrElse Not g.Joined OrElse g.Closing Then Continue For
      Try : g.Server.SendMessage(text) : Catch : End Try
    Next
  End Sub

  Private Sub ReportState(ByVal name As String, ByVal status As String, ByVal detail As String)
    ' Sends state/<name>/<status>/<detail> to whoever currently acts as host.
    SendToHost(CoWatchProto.Build("state", name, status, detail))
  End Sub

  ''' <summary>
  ''' 게스트(상담원) 에게 띄울 화면 크기를 구한다.
  ''' 듀얼 모니터 환경에서 Screen.PrimaryScreen 만 쓰면 상담원이 게스트 화면에서 다른
  ''' 모니터로 마우스를 넘길 수 없으므로, 연결된 모든 모니터를 포함하는 가상 화면
  ''' (SystemInformation.VirtualScreen 과 같은 경계) 영역을 사용한다.
  ''' </summary>
  Private Shared Function CaptureBounds() As Rectangle
    ' Example: two 1920x1080 screens side by side give 3840x1080; with the second one on the left,
    ' the location has a negative X. Three such screens give 5760, which is over 5120, so the
    ' primary screen is used instead.
    Dim r = Rectangle.Empty
    For Each sc In Screen.AllScreens
      r = If(r.IsEmpty, sc.Bounds, Rectangle.Union(r, sc.Bounds))
    Next
    If r.Width <= 0 OrElse r.Height <= 0 OrElse r.Width > 5120 Then
      r = Screen.PrimaryScreen.Bounds     ' 비정상적으로 큰 값(모니터 사양 이상치) 방지
    End If
    Return r
  End Function

  Private Shared Sub DisposeLater(ByVal t As Task(Of P2PJoin))
    If t Is Nothing Then Return
    ' The late P2P link is disposed whenever its attempt finishes; a faulted task throws on Result
    ' and is ignored.
    t.ContinueWith(Sub(x)
                     Try
                       If x.Result IsNot Nothing Then x.Result.Dispose()
                     Catch
                     End Try
                   End Sub)
  End Sub

  Private Function NewServer(ByVal g As Guest) As JRemote2.JRemoteServer2
    ' The 1x1 hidden control lives on the owner form, and reading Handle forces its window handle
    ' to exist before it is initialized and started.
    Dim srv As New JRemote2.JRemoteServer2 With {.Visible = False, .Size = New Size(1, 1)}
    Owner.Controls.Add(srv)
    Dim h As IntPtr = srv.Handle
    ' The handlers capture g, so events from each server instance reach the guest it belongs to.
    AddHandler srv.ReceiveChatMessage, Sub(s, msg) OnGuestMessage(g, msg)
    AddHandler srv.Disconnected, Sub(s, e) OnGuestDisconnected(g)
    g.Server = srv
    Return srv
  End Function

  Private Sub StopServer(ByVal g As Guest)
    ' g.Server is cleared first so later code sees no server even if stopping or disposing fails.
    Dim s = g.Server
    g.Server = Nothing
    If s Is Nothing Then Return
    Try
      If s.IsStarted Then s.Stop()
    Catch
    End Try
    Try : Owner.Controls.Remove(s) : s.Dispose() : Catch : End Try
  End Sub

  Private Sub FailGuest(ByVal g As Guest, ByVal why As String)
    ' The entry is removed only if it is this exact object, so a newer guest with the same name
    ' stays.
    If Guests.ContainsKey(g.Name) AndAlso Guests(g.Name) Is g Then Guests.Remove(g.Name)
    g.Closing = True
    StopServer(g)
    If g.Link IsNot Nothing Then g.Link.Close() : g.Link = Nothing
    ReportState(g.Name, "failed", why)
  End Sub

  Private Sub OnGuestMessage(ByVal g As Guest, ByVal message As String)
    ' Messages arriving after a guest began closing are ignored.
    If message Is Nothing OrElse g.Closing Then Return
    If message.StartsWith("ftx:", StringComparison.Ordinal) Then
      ' 방장이 보낸 파일 전송 메시지 — 메인에서 전처리 후 재주입.
      ' (방장이 아닌 게스트가 보낸 ftx: 는 무시한다.)
      If g.IsHost AndAlso PrimaryGone Then RaiseEvent HostFileMessage(message)
      Return
    End If

    If CoWatchProto.IsCoWatch(message) Then
      ' 방장(host = true) 고객이 primary 부재중일 때 보유 상담원 목록을 직접 보낸다.
      ' 고객에게 받은 co… 는 방장에서만 처리하고 외부로 중계하지 않는다.
      If g.IsHost Then HandlePrimaryMessage(message)
      Return
    End If

    ' 게스트에게서 온 메시지 후처리:
    '   - end: 수신 → 연결 해제
    '   - cmd: → 제어 모드이면 해당 프로그램 실행
    '   - newsize:/changeagent: → 후처리 없음
    '   - 그 외(채팅 등) → 채팅 화면에 표시 + primary 와 다른 게스트에 중계
    Dim h As String = If(message.Contains(":"), message.Substring(0, message.IndexOf(":")), "")
    Select Case h
      Case "end"          ' 게스트 쪽 연결 해제
        ' The guest ended the session itself, so no end: is sent back, but its departure is still
        ' reported.
        RemoveGuest(g, False, True)
      Case "cmd"          ' 명령어 수신 (제어 모드일 때만 실행)
        ' Commands from view-mode guests and unknown command names do nothing.
        If g.Mode = "control" Then
          Try
            Dim cmd = message.Substring(4)
            Select Case cmd
              Case "notepad"
                Process.Start("notepad.exe")
              Case "explorer"
                Process.Start("explorer.exe")
              Case "controlpanel"
                Process.Start("control.exe")
              Case "browser"
                Process.Start("https://www.support.example")
            End Select
          Catch : End Try
        End If
      Case "changeagent", "newsize"
        ' 후처리 없음
      Case Else   ' 채팅 메시지
        ' 고객 화면 채팅 표시 (메인 폼 UI 로)
        RaiseEvent GuestChat(g.Name, message)
        ' primary 로 중계 + 다른 게스트
        Dim ch = CoWatchProto.Build("chat", g.Name, CoWatchProto.EncodeText(message))
        ' While the primary is away, the chat reaches the host only through SendToGuests like any
        ' other guest.
        If Not PrimaryGone Then
          Try
            If SendToPrimary IsNot Nothing Then SendToPrimary(ch)
          Catch
          End Try
        End If
        ' The sender is excluded so it does not receive its own chat back.
        SendToGuests(ch, g)
    End Select
  End Sub

  Private Sub OnGuestDisconnected(ByVal g As Guest)
    ' Only joined guests are handled here; a drop during connecting is dealt with by the
    ' TryConnect loop and AddGuest.
    If Not g.Closing AndAlso g.Joined Then RemoveGuest(g, False, True)
  End Sub

  ' ── 게스트 추가 ──

  Private Async Sub AddGuest(ByVal ag As CoWatchAgent, ByVal mode As String)
    ' Async Sub: HandlePrimaryMessage returns before the connection is made, and results are
    ' reported later through ReportState.
    If mDisposed Then Return
    Dim g As Guest = Nothing
    If Guests.TryGetValue(ag.Name, g) Then
      ' If the name exists with the same mode, the current state is only reported again. If the
      ' mode differs but the guest has not joined yet, "connecting" is reported with the old mode
      ' and the new mode is dropped.
      If g.Mode = mode Then ReportState(ag.Name, If(g.Joined, "joined", "connecting"), mode) : Return
      ' 같은 이름의 고객을 다른 모드로 다시 추가한 경우 — 기존 연결로 교체하지 않고 모드만 전환한다
      If g.Joined AndAlso g.Server IsNot Nothing Then
        g.Mode = mode
        g.Server.IsControl = (mode = "control")
        Try
          If g.IsHost Then
            g.Server.SendMessage(CoWatchProto.Build("promote", mode))
          Else
            ' "guest/<mode>/<현재 host 이름>" — 계승으로 방장이 다른 사람일 수 있으므로
            ' 현재 host 를 함께 알려 줘야 그 계승자가 승계 판정을 할 수 있다.
            g.Server.SendMessage(CoWatchProto.Build("guest", mode, CurrentHostName()))
          End If
        Catch : End Try
        ReportState(ag.Name, "joined", mode)
        Return
      End If
      ReportState(ag.Name, "connecting", g.Mode) : Return
    End If
    g = New Guest With {.Name = ag.Name, .Mode = mode}
    ' The guest is stored before any await, so a duplicate add during connecting hits the branch
    ' above.
    Guests(ag.Name) = g
    ReportState(ag.Name, "connecting", mode)

    ' SB 상담원은 공인 IP 가 로컬 PC 와 같으면 로컬로 직접 연결한다 (루프백 회피)
    Dim targetIp As String = ag.Ip
    ' For an "sb" agent whose public address equals ours, its local address is dialled instead.
    If ag.Kind = "sb" AndAlso ag.LocalIp <> "" Then
      Dim pub As String = ""
      Try
        If MyPublicIp IsNot Nothing Then pub = MyPublicIp()
      Catch
      End Try
      If pub <> "" AndAlso pub = ag.Ip Then targetIp = ag.LocalIp
    End If
    Dim addr As IPAddress = Nothing
    ' An unparsable address removes the guest and reports failed.
    If Not IPAddress.TryParse((If(targetIp, "")).Trim(), addr) Then FailGuest(g, "IP 주소가 올바르지 않음") : Return

    ' P2P 타깃: agent 는 고정 Id, sb 는 localip 의 상담원 Id
    Dim peerTask As Task(Of P2PJoin) = Nothing
    If P2PConfig.Enabled Then
      Dim tgtId = If(ag.Kind = "sb", P2PIds.StandbyId(ag.Name, ag.LocalIp, ag.Port), P2PIds.AgentId(ag.Name, ag.Port))
      ' The P2P attempt runs on the thread pool alongside the direct attempt in TryConnect.
      peerTask = Task.Run(Function() P2PJoin.ConnectBest(ag.Ip, tgtId, P2PApp, 3, 6000))
    End If

    Dim ok = Await TryConnect(g, addr, ag.Port, peerTask)
    ' If the guest was removed, or the host disposed, while connecting, the link is closed and
    ' nothing further is reported here.
    If g.Closing OrElse mDisposed Then
      If g.Link IsNot Nothing Then g.Link.Close()
      Return
    End If
    If Not ok Then FailGuest(g, "상대 상담원에게 접속할 수 없음") : Return

    ' Joined is set before the greeting so HasActiveGuests and SendToGuests count this guest from
    ' now on.
    g.Joined = True
    Try
      g.Server.SendMessage(CoWatchProto.Build("guest", mode, CurrentHostName()))
      If ConnectFromMessage IsNot Nothing Then g.Server.SendMessage(ConnectFromMessage())
    Catch : End Try
    ReportState(ag.Name, "joined", mode)
  End Sub

  ''' <summary>
  ''' 상담원 IP = P2P(설정 시) + TCP 직접(후보). P2P 가 붙으면 로컬 TCP 브리지를
  ''' 열어 JRemote2 로 연결한다.
  ''' </summary>
  Private Async Function TryConnect(ByVal g As Guest, ByVal ip As IPAddress, ByVal port As Integer, ByVal peerTask As Task(Of P2PJoin)) As Task(Of Boolean)
    Dim srv = NewServer(g)
    Dim b = CaptureBounds()
    ' The first server connects directly to the agent's address and port; a failure here fails the
    ' whole attempt.
    Try : srv.Initialize(port, 0, g.Mode = "control", True, ip, b.Location, b.Size) : srv.Start()
    Catch : DisposeLater(peerTask) : Return False : End Try
    Dim peer As P2PJoin = Nothing
    Dim watch As Stopwatch = Stopwatch.StartNew()   ' 직접 연결 시도 경과 시간
    ' The loop polls every 30 ms. A running direct connection wins at once. A ready P2P link is
    ' used right away unless TCP is already connected, in which case it waits up to 3 s. Without
    ' P2P, the attempt gives up after 3 s, and it stops after 15 s in any case.
    While Not g.Closing AndAlso Not mDisposed
      ' TCP 직접 IP 연결 — 성공하면 바로 사용
      If srv.IsRunning Then
        g.ConnIp = ip.ToString() : g.ConnPort = port      ' 이 단말기의 실제 접속 IP/포트 보관
        If peer IsNot Nothing Then peer.Dispose()
        DisposeLater(peerTask)
        Return True
      End If
      If peerTask IsNot Nothing AndAlso peerTask.IsCompleted Then
        ' A faulted task counts as no link, and peerTask is cleared so the result is read only
        ' once.
        Try : peer = peerTask.Result : Catch : peer = Nothing : End Try : peerTask = Nothing
        If peer IsNot Nothing AndAlso Not peer.Ok Then peer.Dispose() : peer = Nothing
      End If
      ' P2P 가 성공했고 직접 연결이 진행 중이 아니거나 3초가 지났으면 P2P 브리지로 전환.
      If peer IsNot Nothing AndAlso (Not srv.IsTcpConnected OrElse watch.ElapsedMilliseconds > 3000) Then
        ' The direct server is replaced by a new one pointed at the bridge's loopback port; from
        ' here the guest owns the link, and FailGuest or RemoveGuest closes it.
        StopServer(g)
        g.Link = peer
        srv = NewServer(g)
        Try : srv.Initialize(peer.LocalPort, 0, g.Mode = "control", True, IPAddress.Loopback, b.Location, b.Size) : srv.Start()
        Catch : Return False : End Try
        ' 로컬 브리지가 붙는 동안(최대 8초)에는 직접 시도를 멈추고 기다린다
        Dim bw As Stopwatch = Stopwatch.StartNew()
        While bw.ElapsedMilliseconds < 8000 AndAlso Not g.Closing AndAlso Not mDisposed
          If srv.IsRunning Then
            g.ConnIp = IPAddress.Loopback.ToString() : g.ConnPort = peer.LocalPort
            Return True
          End If
          Await Task.Delay(30)
        End While
        ' g.Link stays set, so AddGuest's FailGuest closes the link.
        Return False       ' P2P 브리지 연결 실패
      End If
      ' 직접 연결 절대 한계, 또는 3초 경과 후 P2P 도 없으면 포기 →
      ' 호출부(AddGuest)에서 FailGuest(상담원에게 보고)
      If watch.ElapsedMilliseconds > 15000 OrElse
         (watch.ElapsedMilliseconds > 3000 AndAlso peerTask Is Nothing AndAlso peer Is Nothing) Then Exit While
      Await Task.Delay(30)
    End While
    ' A peer read but not used and a still-pending P2P attempt are both released before reporting
    ' failure.
    If peer IsNot Nothing Then peer.Dispose()
    DisposeLater(peerTask)
    Return False
  End Function

  Private Sub RemoveGuest(ByVal g As Guest, ByVal sendEnd As Boolean, ByVal report As Boolean)
    ' Because of the Closing check, a Disconnected event raised while stopping does not remove the
    ' guest a second time.
    If g.Closing Then Return
    g.Closing = True
    If Guests.ContainsKey(g.Name) AndAlso Guests(g.Name) Is g Then Guests.Remove(g.Name)
    If sendEnd AndAlso g.Joined AndAlso g.Server IsNot Nothing Then
      Try
        g.Server.SendMessage("end:")
        Dim sent As Stopwatch = Stopwatch.StartNew()
        ' The message loop keeps running for about 300 ms after end: is sent, before the server is
        ' stopped.
        While sent.ElapsedMilliseconds < 300
          Application.DoEvents() : System.Threading.Thread.Sleep(15)
        End While
      Catch : End Try
    End If
    StopServer(g)
    If g.Link IsNot Nothing Then g.Link.Close() : g.Link = Nothing
    If report Then
      ' While the primary is away, a departing host is replaced. If no active guest remains,
      ' LastAgentLeft is raised and the "left" report is skipped, since there is no one to receive
      ' it.
      If PrimaryGone Then
        ' 방장(계승한 가상 primary)이 나가면 남은 게스트 중 다음 계승자를 정한다
        If g.IsHost Then PromoteHost()
        ' primary 부재중에 마지막 게스트까지 나가면 가상 primary 가 없어지므로
        ' 메인 폼에 알린다.
        If Not HasActiveGuests Then
          RaiseEvent LastAgentLeft()
          Return
        End If
      End If
      ' Only guests that had joined report "left".
      If g.Joined Then ReportState(g.Name, "left", "")
    End If
  End Sub

  Public Sub StopAll()
    For Each g In Guests.Values.ToList()
      ' Every guest gets end: but no state reports are made; PreferredHost is not cleared.
      RemoveGuest(g, True, False)
    Next
    Guests.Clear()
    PrimaryGone = False
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    If mDisposed Then Return
    StopAll()
    ' mDisposed stops AddGuest and TryConnect work that resumes after disposal.
    mDisposed = True
  End Sub
End Class
