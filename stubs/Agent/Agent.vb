' Agent-side stand-in (the agent's own program is not part of this project): a form that hosts the
' project's JRemoteViewer2, listens on the port given as the first argument (default 5950, the port
' of the online agent in stubs/WebService/agents.txt), shows the customer's screen and chat, and
' sends chat lines and the commands that frmRServer handles. Files go both ways through the
' project's FileTransfer on the side DataChannel it asks for once the customer's info arrives.
' "Co-watch" picks another agent from the web service's list (CoWatchViewerState.Pick) and sends
' the customer the add or remove command; the customer's co-watch reports are logged.
Imports System.Drawing
Imports System.Windows.Forms
Imports HelpMe
Imports HelpMe.JRemote2

Module Agent

    Const Mark As String = "{$$(^_50_'t_)$$}"

    Sub Main(args As String())
        Dim f As New Form With {.Text = "Agent stand-in", .Size = New Size(900, 700)}
        Dim viewer As New JRemoteViewer2 With {.Dock = DockStyle.Fill}
        Dim log As New ListBox With {.Dock = DockStyle.Right, .Width = 280}
        Dim line As New TextBox With {.Dock = DockStyle.Fill}
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Right, .AutoSize = True}
        Dim bottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
        bottom.Controls.Add(line) : bottom.Controls.Add(bar)
        f.Controls.Add(viewer) : f.Controls.Add(log) : f.Controls.Add(bottom)
        Dim send = Sub(text As String, msg As String)
                       Dim b As New Button With {.Text = text, .AutoSize = True}
                       AddHandler b.Click, Sub()
                                               Dim m As String = If(msg, line.Text)
                                               viewer.SendMessage(m)
                                               log.Items.Add("> " & m)
                                           End Sub
                       bar.Controls.Add(b)
                   End Sub
        send("Send", Nothing)
        send("Disconnect", Mark & "control_command" & Mark)
        send("Monitor off", Mark & "special_command" & Mark & "monitoroff")
        Dim ftx As New FileTransfer(AddressOf viewer.SendMessage, f, "고객")
        AddHandler ftx.Notice, Sub(t) log.Items.Add(t)
        Dim fileButton As New Button With {.Text = "Send file", .AutoSize = True}
        AddHandler fileButton.Click, Sub()
                                         Using d As New OpenFileDialog With {.Multiselect = True}
                                             If d.ShowDialog(f) = DialogResult.OK Then ftx.ConfirmAndSend(d.FileNames)
                                         End Using
                                     End Sub
        bar.Controls.Add(fileButton)
        Dim coWatch As New CoWatchViewerState
        Dim coButton As New Button With {.Text = "Co-watch", .AutoSize = True}
        AddHandler coButton.Click, Sub()
                                       Dim m = coWatch.Pick(f, Function() If(New AgentInfo().AgentList, New Dictionary(Of Integer, String())).Values.Select(
                                           Function(a) New CoWatchAgent With {.Name = a(0), .Kind = "agent", .Ip = a(2), .Port = CInt(a(3))}).ToList())
                                       If m Is Nothing Then Return
                                       viewer.SendMessage(m)
                                       log.Items.Add("> " & m)
                                   End Sub
        bar.Controls.Add(coButton)
        AddHandler viewer.ReceiveChatMessage, Sub(s, m)
                                                  If ftx.HandleMessage(m) Then Return
                                                  log.Items.Add("< " & m)
                                                  Dim note = coWatch.Handle(m, False)
                                                  If note <> "" Then log.Items.Add(note)
                                                  If Not m.StartsWith("customer_info") Then Return
                                                  Dim token As String = DataChannel.NewToken()
                                                  DataChannel.AcceptAsync(DataChannel.FindViewerListener(viewer), token, 10000, f, Sub(ch) ftx.Channel = ch)
                                                  ftx.RequestChannel(token)
                                              End Sub
        AddHandler viewer.Connected, Sub(s, e) log.Items.Add("customer connected")
        AddHandler viewer.Disconnected, Sub(s, e) log.Items.Add("customer disconnected")
        AddHandler viewer.ThrowErrorsBack, Sub(m) log.Items.Add("error: " & m)
        viewer.Initialize(True, False, "127.0.0.1", If(args.Length > 0, CInt(args(0)), 5950), 0)
        AddHandler f.Shown, Sub() viewer.Connect()
        Application.Run(f)
    End Sub

End Module
