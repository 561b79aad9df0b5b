' Test runner: each test drives the program's own classes; prints "N passed, N failed".
Imports System.Configuration
Imports System.Drawing
Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports HelpMe
Imports HelpMe.JRemote2

Module Tests

    Private Passed, Failed As Integer
    Private Dialogs As New List(Of String)
    Private AcceptOffers As Boolean

    <STAThread>
    Sub Main()
        ' Closes the program's message boxes and records their titles.
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If f.Modal Then
                                            Dialogs.Add(f.Text)
                                            If AcceptOffers AndAlso TypeOf f Is IncomingOfferForm Then f.DialogResult = DialogResult.OK Else f.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        Dim stub = Function(name As String) Process.Start("mono", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/" & name & "/bin/Debug/net48/" & name & ".exe"))
        Dim web = stub("WebService"), rendezvous = stub("Rendezvous")
        ' The P2P rendezvous setting points at this machine.
        Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\LanvibexCS\Rendezvous")
            k.SetValue("Host", "127.0.0.1")
            k.SetValue("Port", "7443")
        End Using
        Threading.Thread.Sleep(2000)
        Try
            Run("agent list from the web service", AddressOf AgentListFromService)
            Run("agent list: non-row reply and no server", AddressOf AgentListFailures)
            Run("service check is refused", AddressOf ServiceCheckRefused)
            Run("remote session: handshake and chat both ways", AddressOf RemoteChat)
            Run("cmdConnect's connect: to the agent, and nothing listening", AddressOf ConnectToAgent)
            Run("agent's disconnect command ends the session", AddressOf AgentDisconnectCommand)
            Run("framing: wrong magic, short frame", AddressOf FramingErrors)
            Run("files, error logs and a picture on the data channel; reject, cancel at session end; a timed-out side accept", AddressOf FilesBothWays)
            Run("received file: wrong hash fails, bad offer rejected", AddressOf ReceiveChecks)
            Run("screen recording: grows while recording, closed on stop", AddressOf Recording)
            Run("hand-over to another agent: the earlier recording stops, the new one grows", AddressOf HandOverRecording)
            Run("co-watch messages: round trip, bad add, plain chat", AddressOf CoWatchMessages)
            Run("co-watch guest: added, chat relayed, removed; kept when the primary leaves", AddressOf CoWatchGuest)
            Run("P2P pairing through the rendezvous stand-in: a co-watch guest over the peer link", AddressOf P2PPairing)
            Run("chat: first message, typed line, empty input, unsafe markup, font only, closing while connected", AddressOf ChatWithAgent)
        Finally
            web.Kill()
            rendezvous.Kill()
        End Try
        Console.WriteLine("{0} passed, {1} failed", Passed, Failed)
        Environment.Exit(If(Failed = 0, 0, 1))
    End Sub

    Private Sub Run(name As String, test As Action)
        Try
            test()
            Passed += 1
            Console.WriteLine("ok   " & name)
        Catch ex As Exception
            Failed += 1
            Console.WriteLine("FAIL " & name & ": " & ex.Message)
        End Try
    End Sub

    Private Sub Check(ok As Boolean, what As String)
        If Not ok Then Throw New Exception(what)
    End Sub

    ' frmRServer's own handlers and its RServer control, which are not public.
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Private Sub CallForm(main As frmRServer, name As String, ParamArray args As Object())
        GetType(frmRServer).GetMethod(name, Hidden).Invoke(main, args)
    End Sub

    ' The main form's Disconnect button, as a user's click ends the session.
    Private Sub Disconnect(main As frmRServer)
        CallForm(main, "cmdDisconnect_Click", Nothing, EventArgs.Empty)
    End Sub

    Private Function RServerProperty() As PropertyInfo
        Return GetType(frmRServer).GetProperty("RServer", Hidden)
    End Function

    Private Sub SetAppHome(url As String)
        Dim s = GetType(AgentInfo).Assembly.GetType("HelpMe.My.MySettings").GetProperty("Default").GetValue(Nothing)
        CType(s, SettingsBase)("AppHome") = url
    End Sub

    Private Function WaitFor(cond As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        While Not cond()
            If Date.Now > until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    Sub AgentListFromService()
        SetAppHome("http://localhost:8780/")
        Dim list = New AgentInfo().AgentList
        Check(list IsNot Nothing AndAlso list.Count >= 2, "two agents expected")
        Check(list.Values.Any(Function(a) a(1) = "在線" AndAlso a(2) = "127.0.0.1" AndAlso a(3) = "5950"), "online agent with ip and port")
        Dim main As New frmRServer
        CallForm(main, "cmdRefresh_Click", Nothing, EventArgs.Empty)
        Dim lv = CType(main.Controls.Find("lvAgent", True)(0), ListView)
        Check(lv.Items.Count >= 2 AndAlso lv.Items.Cast(Of ListViewItem)().Any(Function(i) i.Selected AndAlso i.SubItems(1).Text = "在線"), "lvAgent filled, the online agent chosen")
        Check(main.Controls.Find("cmdConnect", True)(0).Enabled, "cmdConnect enabled")
    End Sub

    Sub AgentListFailures()
        SetAppHome("http://localhost:8780/elsewhere/")
        Dim info As New AgentInfo
        Check(info.AgentList Is Nothing AndAlso info.ServerState.StartsWith("Not found"), "the reply is the server state: " & info.ServerState)
        SetAppHome("http://localhost:8799/")
        info = New AgentInfo
        Check(info.AgentList Is Nothing AndAlso info.ServerState.Contains("상담 서버"), "no server: " & info.ServerState)
        Dim shown = Dialogs.Count
        CallForm(New frmRServer, "cmdConnect_Click", Nothing, EventArgs.Empty)
        Check(Dialogs.Count > shown, "no online agent: cmdConnect shows its message")
        SetAppHome("http://localhost:8780/")
    End Sub

    Sub ServiceCheckRefused()
        Dim li As New LicenseInfo("1234-56-7890", "0000")
        Check(li.IsHomePageAlive, "service reached")
        Check(li.NotAvailableReason.ToString().Contains("1234-56-7890"), "reason names the number")
        SetAppHome("http://localhost:8799/")
        Check(Not New LicenseInfo("1234-56-7890", "0000").IsHomePageAlive, "no server: not alive")
        SetAppHome("http://localhost:8780/")
    End Sub

    ' The agent's viewer listens; the customer's server connects out to it, as frmRServer does.
    Private Function Session(port As Integer, ByRef viewer As JRemoteViewer2, ByRef server As JRemoteServer2) As Form
        Dim f As New Form With {.Size = New Size(400, 300)}
        viewer = New JRemoteViewer2 With {.Dock = DockStyle.Fill}
        server = New JRemoteServer2
        f.Controls.Add(viewer) : f.Controls.Add(server)
        f.Show()
        viewer.Initialize(True, False, "127.0.0.1", port, 0)
        viewer.Connect()
        server.Initialize(port, pLMID, True, False, IPAddress.Loopback, Point.Empty, New Size(320, 240))
        server.Start()
        Dim s = server
        Check(WaitFor(Function() s.IsRunning), "server running")
        Return f
    End Function

    Sub RemoteChat()
        Dim viewer As JRemoteViewer2 = Nothing, server As JRemoteServer2 = Nothing
        Dim toServer As String = Nothing, toViewer As String = Nothing
        Dim f = Session(5961, viewer, server)
        AddHandler server.ReceiveChatMessage, Sub(s, m) toServer = m
        AddHandler viewer.ReceiveChatMessage, Sub(s, m) toViewer = m
        viewer.SendMessage("hello from the agent")
        server.SendMessage("hello from the customer")
        Check(WaitFor(Function() toServer = "hello from the agent" AndAlso toViewer = "hello from the customer"), "chat both ways")
        server.Stop()
        viewer.Disconnect()
        f.Close()
    End Sub

    ' An agent's viewer listening on the port; the lines it receives go to got.
    Private Function Agent(port As Integer, got As List(Of String)) As JRemoteViewer2
        Dim viewer As New JRemoteViewer2
        AddHandler viewer.ReceiveChatMessage, Sub(s, m) got.Add(m)
        viewer.Initialize(True, False, "127.0.0.1", port, 0)
        viewer.Connect()
        Return viewer
    End Function

    ' frmRServer with the handles its shown form would have (without its service-check dialog),
    ' connected by cmdConnect to the agent listed by the web service, or to one on the given port.
    Private Function Customer(Optional port As Integer = 0, Optional firstMessage As String = "") As frmRServer
        Dim main As New frmRServer
        main.Controls.Find("txtInitMsg", True)(0).Text = firstMessage
        Dim lv = CType(main.Controls.Find("lvAgent", True)(0), ListView)
        For Each c As Control In {main, lv, CType(RServerProperty().GetValue(main), Control)}
            c.Handle.ToString()
        Next
        If port = 0 Then
            CallForm(main, "cmdRefresh_Click", Nothing, EventArgs.Empty)
        Else
            lv.FocusedItem = lv.Items.Add(New ListViewItem({"Agent Kim", "在線"}) With {.Tag = New Object() {"127.0.0.1", port}})
        End If
        CallForm(main, "cmdConnect_Click", Nothing, EventArgs.Empty)
        Return main
    End Function

    Sub ConnectToAgent()
        Dim got As New List(Of String), info As ServerInfoEventArgs = Nothing
        Dim viewer = Agent(5950, got)
        AddHandler viewer.ReceivServerInfo, Sub(s, e) info = e
        Dim main = Customer()
        Check(CType(RServerProperty().GetValue(main), JRemoteServer2).IsRunning, "connected within the wait")
        Check(WaitFor(Function() info IsNot Nothing AndAlso got.Any(Function(m) m.StartsWith("customer_info^_50_'t_"))), "server info and customer_info reach the agent")
        Dim badges = Function() Application.OpenForms.OfType(Of SupportBadge)().Count()
        Check(badges() = 1, "on-support marker shown")
        Disconnect(main)
        Check(badges() = 0 AndAlso WaitFor(Function() got.Contains("end:")), "end: sent, marker closed")
        CallForm(main, "cmdRefresh_Click", Nothing, EventArgs.Empty)
        CallForm(main, "cmdConnect_Click", Nothing, EventArgs.Empty)
        Check(CType(RServerProperty().GetValue(main), JRemoteServer2).IsRunning AndAlso WaitFor(Function() badges() = 1), "connected again, marker shown again")
        Disconnect(main)
        Check(badges() = 0, "marker closed again")
        viewer.Disconnect()
        Dim shown = Dialogs.Count
        CallForm(New frmRServer, "ConnectToRemoteComputer", "Agent Kim", "127.0.0.1", 5999)
        Check(Dialogs.Count > shown, "time-out message")
    End Sub

    Sub AgentDisconnectCommand()
        Dim viewer As JRemoteViewer2 = Nothing, server As JRemoteServer2 = Nothing
        Dim f = Session(5962, viewer, server)
        Dim main As New frmRServer
        RServerProperty().SetValue(main, server)
        Dim s = server
        viewer.SendMessage("{$$(^_50_'t_)$$}control_command{$$(^_50_'t_)$$}")
        Check(WaitFor(Function() Not s.IsStarted), "the session ended")
        viewer.Disconnect()
        f.Close()
    End Sub

    Sub FramingErrors()
        Check(Not Proto.IsMagic(System.Text.Encoding.ASCII.GetBytes("JRM1"), 4) AndAlso Not Proto.IsMagic(Proto.Magic, 3), "wrong or short magic refused")
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim c As New Sockets.TcpClient
        c.Connect(IPAddress.Loopback, CType(l.LocalEndpoint, IPEndPoint).Port)
        Dim s = l.AcceptSocket()
        c.Client.Send(New Byte() {3, 1, 0, 0, 0, 65, 2, 10, 0, 0, 0, 1, 2})
        c.Client.Shutdown(Sockets.SocketShutdown.Send)
        Dim t As Byte, body As Byte() = Nothing, hdr(4) As Byte
        Check(Proto.ReadFrame(s, hdr, t, body) AndAlso t = 3 AndAlso body.Length = 1, "whole frame read")
        Check(Not Proto.ReadFrame(s, hdr, t, body), "short frame refused")
        l.Stop()
    End Sub

    ' The agent's side asks for the data channel on its viewer's listener once the customer's info arrives.
    Sub FilesBothWays()
        Dim viewer = Agent(5964, New List(Of String)), agentForm As New Form, cancelled As Boolean
        agentForm.Handle.ToString()
        Dim agentTx As New FileTransfer(AddressOf viewer.SendMessage, agentForm, "customer")
        AddHandler viewer.ReceiveChatMessage, Sub(s, m)
                                                  If agentTx.HandleMessage(m) OrElse Not m.StartsWith("customer_info") Then Return
                                                  Dim token = DataChannel.NewToken()
                                                  DataChannel.AcceptAsync(DataChannel.FindViewerListener(viewer), token, 10000, agentForm, Sub(ch) agentTx.Channel = ch)
                                                  agentTx.RequestChannel(token)
                                              End Sub
        Dim main = Customer(5964)
        Dim chat = ChatOf(main)
        Check(WaitFor(Function() chat.FileTx IsNot Nothing AndAlso chat.FileTx.PeerSupports AndAlso agentTx.PeerSupports), "data channel open on both sides")
        Dim folder = FileTransfer.GetReceiveFolder()
        Dim sendOne = Function(from As FileTransfer) As String
                          Dim name = Guid.NewGuid().ToString("N") & ".bin", data(200000) As Byte
                          Call New Random().NextBytes(data)
                          IO.File.WriteAllBytes(IO.Path.Combine(IO.Path.GetTempPath(), name), data)
                          Check(from.SendFile(IO.Path.Combine(IO.Path.GetTempPath(), name)), "offered")
                          Check(WaitFor(Function() Not from.IsBusy), "transfer settled")
                          Dim got = IO.Path.Combine(folder, name)
                          Return If(IO.File.Exists(got) AndAlso IO.File.ReadAllBytes(got).SequenceEqual(data), name, Nothing)
                      End Function
        Check(sendOne(chat.FileTx) IsNot Nothing, "customer's file arrives whole")
        Dim received = agentTx.TransferLog.Count
        GetType(frmChat).GetMethod("SendErrorLogs", Hidden).Invoke(chat, {New Button})
        Check(WaitFor(Function() agentTx.TransferLog.Count > received AndAlso agentTx.TransferLog.Last().Contains("오류기록_")), "error log pack sent")
        Check(chat.FileTx.SendImage(New Bitmap(40, 30)) AndAlso WaitFor(Function() agentTx.TransferLog.Last().Contains("받은 그림")), "picture sent")
        AcceptOffers = True
        Check(sendOne(agentTx) IsNot Nothing, "agent's file accepted on IncomingOfferForm and saved")
        AcceptOffers = False
        Dim told As String = Nothing
        AddHandler agentTx.Notice, Sub(t) told = t
        Check(sendOne(agentTx) Is Nothing AndAlso told.EndsWith("이(가) 받지 않았습니다."), "rejected file: sender told, nothing saved")
        ' The session ends while the agent is still deciding.
        agentTx.ConfirmReceive = Function(n, size)
                                     viewer.Disconnect()
                                     cancelled = WaitFor(Function() Not chat.FileTx.IsBusy)
                                     Return False
                                 End Function
        Dim pending = IO.Path.Combine(IO.Path.GetTempPath(), "ftx-test.txt")
        IO.File.WriteAllText(pending, "x")
        Check(chat.FileTx.SendFile(pending) AndAlso WaitFor(Function() cancelled), "pending send cancelled when the session ends")
        Disconnect(main)
        ' A side accept that timed out leaves later connections to the listener's owner.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0), settled As Boolean
        l.Start()
        DataChannel.AcceptAsync(l, "t", 200, agentForm, Sub(ch) settled = ch Is Nothing)
        Check(WaitFor(Function() settled), "side accept timed out")
        Using c As New Sockets.TcpClient("127.0.0.1", CType(l.LocalEndpoint, IPEndPoint).Port)
            Check(l.BeginAcceptSocket(Nothing, Nothing).AsyncWaitHandle.WaitOne(2000), "a later connection reaches the listener's owner")
        End Using
        l.Stop()
    End Sub

    Sub ReceiveChecks()
        Dim sent As New List(Of String), owner As New Form
        owner.Handle.ToString()
        Dim ftx As New FileTransfer(AddressOf sent.Add, owner, "agent")
        Check(Not ftx.HandleMessage("hello") AndAlso ftx.HandleMessage("ftx:offer|B|x|"), "chat passes through, transfer lines are taken")
        Check(sent.Last() = "ftx:reject|B|bad", "offer with a bad size rejected")
        ftx.HandleMessage("ftx:offer|A|0|" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("empty.txt")))
        Check(WaitFor(Function() sent.Contains("ftx:accept|A")), "accepted")
        ftx.HandleMessage("ftx:end|A|00")
        Check(sent.Last() = "ftx:fail|A|hash" AndAlso Not ftx.IsBusy, "wrong hash: fail answered")
    End Sub

    Sub Recording()
        Dim main As New frmRServer, before = IO.Directory.GetFiles(GetChatSavePath(), "*.mp4")
        CallForm(main, "StartScreenRecord")
        Dim file = IO.Directory.GetFiles(GetChatSavePath(), "*.mp4").Except(before).Single()
        Dim size = Function() New IO.FileInfo(file).Length
        Check(WaitFor(Function() size() > 0), "first frame written")
        Dim first = size()
        Check(WaitFor(Function() size() > first), "file grows")
        CallForm(main, "StopScreenRecord")
        Dim stopped = size()
        Check(Not WaitFor(Function() size() > stopped, 1.5), "no growth after the stop")
        IO.File.Open(file, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
        IO.File.Delete(file)
    End Sub

    ' Recording on, as where the OS version reads above 7; the agent hands the customer over to Agent Lee.
    Sub HandOverRecording()
        Dim os = GetType(Environment).GetField("os", BindingFlags.NonPublic Or BindingFlags.Static), was = Environment.OSVersion
        os.SetValue(Nothing, New OperatingSystem(PlatformID.Unix, New Version(7, 3)))
        Dim before = IO.Directory.GetFiles(GetChatSavePath(), "*.mp4"), toLee As New List(Of String)
        Dim files = Function() IO.Directory.GetFiles(GetChatSavePath(), "*.mp4").Except(before).ToArray()
        Dim size = Function(f As String) New IO.FileInfo(f).Length
        Dim kim = Agent(5970, New List(Of String)), lee = Agent(5971, toLee)
        Try
            Dim main = Customer(5970)
            Check(WaitFor(Function() files().Length = 1), "first session records")
            Dim first = files().Single()
            kim.SendMessage("{$$(^_50_'t_)$$}current_state{$$(^_50_'t_)$$}Agent Lee" & vbCrLf & "127.0.0.1" & vbCrLf & "5971")
            Check(WaitFor(Function() toLee.Any(Function(m) m.StartsWith("customer_info")) AndAlso files().Length = 2, 20), "reconnected to Agent Lee, a second file")
            Dim second = files().Except({first}).Single(), a = size(first), b = size(second)
            WaitFor(Function() False, 1.5)
            Check(size(first) = a AndAlso size(second) > b, "only the new file grows")
            Disconnect(main)
            b = size(second)
            Check(Not WaitFor(Function() size(second) > b, 1.5), "no file grows after the session ends")
        Finally
            os.SetValue(Nothing, was)
            kim.Disconnect()
            lee.Disconnect()
        End Try
        For Each f In files()
            IO.File.Delete(f)
        Next
    End Sub

    Sub CoWatchMessages()
        Dim fields = {"chat", "A/B %", CoWatchProto.EncodeText("줄" & vbCrLf & "둘")}
        Dim back = CoWatchProto.Parse(CoWatchProto.Build(fields))
        Check(back.SequenceEqual(fields) AndAlso CoWatchProto.DecodeText(back(2)) = "줄" & vbCrLf & "둘", "round trip")
        Check(CoWatchProto.Parse("hello") Is Nothing AndAlso CoWatchProto.DecodeText("%%") = "", "not co-watch, bad text")
        Dim sent As New List(Of String), host As New CoWatchHost(New Form, "HelpMe") With {.SendToPrimary = AddressOf sent.Add}
        Check(host.HandlePrimaryMessage(CoWatchProto.Build("add", "agent", "view", "X", "127.0.0.1", "abc", "")) AndAlso
              sent.Single() = CoWatchProto.Build("state", "X", "failed", "상담원 정보가 올바르지 않음"), "bad port reported as failed")
        Check(Not host.HandlePrimaryMessage("plain chat"), "chat passes through")
    End Sub

    Sub CoWatchGuest()
        Dim toPrimary As New List(Of String), toGuest As New List(Of String)
        Dim primary = Agent(5966, toPrimary), guest = Agent(5967, toGuest)
        Dim main = Customer(5966), chat = ChatOf(main)
        Dim add = CoWatchProto.Build("add", "agent", "view", "Agent Lee", "127.0.0.1", "5967", "")
        primary.SendMessage(add)
        Check(WaitFor(Function() toGuest.Contains(CoWatchProto.Build("guest", "view", "Agent Kim")) AndAlso toPrimary.Contains(CoWatchProto.Build("state", "Agent Lee", "joined", "view")), 20), "guest connected, primary told")
        guest.SendMessage("hello from the guest")
        Check(WaitFor(Function() toPrimary.Contains(CoWatchProto.Build("chat", "Agent Lee", CoWatchProto.EncodeText("hello from the guest")))), "guest chat relayed to the primary")
        primary.SendMessage(CoWatchProto.Build("remove", "Agent Lee"))
        Check(WaitFor(Function() toGuest.Contains("end:") AndAlso toPrimary.Contains(CoWatchProto.Build("state", "Agent Lee", "left", ""))), "guest removed")
        primary.SendMessage(add)
        Check(WaitFor(Function() chat.CoWatch.HasActiveGuests, 20), "guest added again")
        primary.Disconnect()
        Check(WaitFor(Function() CBool(GetType(frmChat).GetMethod("LinkUp", Hidden).Invoke(chat, Nothing)) AndAlso Not chat.RServer.IsStarted), "primary gone, the guest keeps the link")
        chat.CoWatch.StopAll()
        guest.Disconnect()
        Disconnect(main)
    End Sub

    ' Nothing listens on the guest's listed port 5969; its viewer on 5968 waits for peers under that
    ' port's id, so only the peer link through the rendezvous stand-in reaches it.
    Sub P2PPairing()
        Dim toGuest As New List(Of String), reports As New List(Of String), owner As New Form
        Dim guest = Agent(5968, toGuest)
        Dim waiter = P2PWaiter.Start(P2PIds.AgentId("Agent Park", 5969), "HelpMe", "127.0.0.1", 5968)
        Check(WaitFor(Function() waiter.Registered), "waiter registered")
        owner.Handle.ToString()
        Dim host As New CoWatchHost(owner, "HelpMe") With {.SendToPrimary = AddressOf reports.Add}
        host.HandlePrimaryMessage(CoWatchProto.Build("add", "agent", "view", "Agent Park", "127.0.0.1", "5969", ""))
        Check(WaitFor(Function() reports.Contains(CoWatchProto.Build("state", "Agent Park", "joined", "view")) AndAlso toGuest.Contains(CoWatchProto.Build("guest", "view", "")), 25), "guest joined over the peer link")
        host.Dispose()
        waiter.Stop()
        guest.Disconnect()
    End Sub

    ' The chat that OnSupportConnected opens.
    Private Function ChatOf(main As frmRServer) As frmChat
        Dim field = GetType(frmRServer).GetField("ChatForm", Hidden)
        WaitFor(Function() field.GetValue(main) IsNot Nothing)
        Return CType(field.GetValue(main), frmChat)
    End Function

    ' Last: closing the chat while connected ends the program (Application.Exit).
    Sub ChatWithAgent()
        Dim got As New List(Of String)
        Dim viewer = Agent(5965, got)
        Dim main = Customer(5965, "first question")
        Dim chat = ChatOf(main)
        Check(WaitFor(Function() got.Contains("first question"), 20), "first message sent at Shown")
        Dim input = chat.Controls.Find("txtMsg", True)(0)
        For Each line In {"  ", "a typed line"}
            input.Text = line
            GetType(frmChat).GetMethod("cmdSendMsg_Click", Hidden).Invoke(chat, {Nothing, EventArgs.Empty})
        Next
        Check(WaitFor(Function() got.Contains("a typed line")) AndAlso Not got.Contains("  ") AndAlso input.Text = "", "typed line sent, empty input not")
        Check(ChatView.MessageToHtml("<a href=""jav&#x61;script:x()"">x</a>").StartsWith("&lt;a") AndAlso ChatView.MessageToHtml("<b>굵게</b>") = "<b>굵게</b>", "markup outside the allowed set shown as text")
        Dim box = CType(input, MyRichTextBox)
        box.Text = "font only"
        box.ApplyColorFont("font", Nothing, New Font(box.Font.FontFamily, 15))
        box.Select(0, 4)
        Check(box.SelectionFont.Size = 15, "font set with no colour")
        box.Text = ""
        Dim asked = Dialogs.Count
        DisconnectedByAgent = False
        chat.Close()
        Check(Dialogs.Count > asked AndAlso WaitFor(Function() got.Contains("end:")) AndAlso Not chat.RServer.IsStarted, "closing asks, sends end: and stops RServer")
        Disconnect(main)
    End Sub

End Module
