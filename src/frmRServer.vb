Imports System.Net
Public Class frmRServer

    Dim AgentName As String = "?"
    Dim Cusbiznumber As String
    Dim Cussubnumber As String
    Dim CusCompanyname As String
    Dim CusName As String

    Dim connecttrytime As Double
    Dim LastAgent As String
    Dim LastIP As String
    Dim LastPort As Integer

    Dim CurScreenIndex As Int32 = 0

    Private SR As Object ' 螢幕錄製
    Dim ro As ScreenRecorderLib.RecorderOptions ' 錄製選項

    Dim frmMark As Form
    Dim DisconnectForChangeAgent As Boolean = False
    Dim ChatForm As frmChat

    Sub New()
        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。
        AddHandler Me.Closing, AddressOf frmRServer_Closing
        AddHandler cmdDisconnect.Click, AddressOf cmdDisconnect_Click
    End Sub

    Private Sub frmRServer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RServer.BackColor = Label3.BackColor
        ControlEnabled(False)
        lblBiznumber.BackColor = lblTitle.BackColor
        lblBiznumber.Text = ""
        col_state.Width = lvAgent.Width - col_agent.Width - 5

        txtInitMsg.Text = txtInitMsg.Tag

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        ServicePointManager.Expect100Continue = False

    End Sub

    Public Sub StopScreenRecord()

        If IsNothing(SR) = False Then
            If SR.Status() <> ScreenRecorderLib.RecorderStatus.Idle Then
                If SR.Status() <> ScreenRecorderLib.RecorderStatus.Finishing Then
                    SR.Stop()
                End If
            End If
            Do Until SR.Status = ScreenRecorderLib.RecorderStatus.Idle
                Application.DoEvents()
            Loop
            Try
                SR.Dispose()
            Catch ex As Exception
            End Try
            SR = Nothing
        End If

    End Sub

    ' Also called by frmChat when its window closes.
    Public Sub StopAnyScreenRecord()
        If IsSupportScreenRecord() Then StopScreenRecord()
    End Sub

    Private Sub cmdDisconnect_Click(sender As Object, e As EventArgs)
        DisconnectedNormally = True
        If RServer.IsStarted Then
            RServer.SendMessage("end:")
            RServer.Stop()
        End If
        StopAnyScreenRecord()
        If IsNothing(Me.Tag) = False Then CType(Me.Tag, Form).Close()
    End Sub

    Private Sub frmRServer_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If RServer.IsStarted Then RServer.Stop()
        StopAnyScreenRecord()
    End Sub

    Private Sub frmRServer_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Dim CommandStr As String
        CommandStr = Command()
        If Not IsNothingOrEmpty(CommandStr) Then
            Dim sS() As String = CommandStr.Split({pLMID}, System.StringSplitOptions.RemoveEmptyEntries)
            Cusbiznumber = sS(0)
            If sS.Length > 1 Then
                Cussubnumber = sS(1)
            End If
            If IsNothingOrEmpty(Cussubnumber) Then
                Cussubnumber = "0"
            End If
            If sS.Length > 2 Then
                CusCompanyname = sS(2)
            End If
            If sS.Length > 3 Then
                CusName = sS(3)
            End If

        End If


        Using ConfirmForm = New frmConfirm
            ConfirmForm.Biznumber = Cusbiznumber
            ConfirmForm.Subnumber = Cussubnumber


            If ConfirmForm.ShowDialog(Me) = DialogResult.OK Then
                If IsNothingOrEmpty(ConfirmForm.InitMsg) = False Then
                    txtInitMsg.Text = ConfirmForm.InitMsg
                End If

                Cusbiznumber = ConfirmForm.Biznumber
                Cussubnumber = "0"
                CusCompanyname = ConfirmForm.CompanyName
            Else
                Me.Close()
                Exit Sub
            End If
        End Using

        lblBiznumber.Text = Cusbiznumber


        cmdRefresh_Click(cmdRefresh, EventArgs.Empty)

        HanOn(txtInitMsg.Handle)

    End Sub

    Private Sub cmdConnect_Click(sender As Object, e As EventArgs) Handles cmdConnect.Click

        If IsNothing(lvAgent.FocusedItem) OrElse lvAgent.FocusedItem.SubItems(1).Text <> "在線" Then
            MsgBox(String.Format("請你 先 選線上技術支援人員 ...... 再 </> <{0}> 按 [連線] 按鈕,開始連線", "目前連線狀態為: o 停用"), vbCritical)
            lvAgent.Select()
            Exit Sub
        End If

        cmdConnect.Enabled = True

        AgentName = lvAgent.FocusedItem.Text

        ConnectToRemoteComputer(AgentName, lvAgent.FocusedItem.Tag(0), lvAgent.FocusedItem.Tag(1))

    End Sub


    Private Sub ConnectToRemoteComputer(agent As String, remoteip As String, remoteport As Integer)
        Dim TimedOut As Boolean
        DisconnectForChangeAgent = False
        Dim FullRect As Rectangle = GetFullScreenBounds()
        With RServer
            If FullRect.Width > 0 Then
                FullRect = Screen.PrimaryScreen.Bounds
            End If
            Dim CaptureStartPoint As Drawing.Point = New Drawing.Point(FullRect.X, FullRect.Y)
            Dim CaptureSize As Drawing.Size = New Drawing.Size(FullRect.Width, FullRect.Height)
            .Initialize(remoteport, pLMID, True, False, IPAddress.Parse(remoteip), CaptureStartPoint, CaptureSize)
            If Not .IsStarted Then .Start()
            connecttrytime = DateAndTime.Timer
            Cursor.Current = Cursors.WaitCursor
            LastAgent = agent
            LastIP = remoteip
            LastPort = remoteport
            Dim TimerStarter As Double = DateAndTime.Timer
            Do '等RServer啟動
                If .IsRunning = True Then Exit Do
                Application.DoEvents()
                Dim ElapsedTime As Double = DateAndTime.Timer - TimerStarter
                If ElapsedTime > 10 Then
                    TimedOut = True
                    Exit Do
                End If
            Loop
            If TimedOut Then
                RServer.Stop()
                MsgBox(String.Format("請 稍 候 片 刻 後 再 嘗試 ...... 其它問題,請 </> <{0}> 按 [連線] 按鈕, 連線不成功! 請聯絡 {1}", "9 遠端連接不成功", MSGChatDBAdministra), vbExclamation)
            Else
                StartRemoteSupport(FullRect)
            End If
        End With
    End Sub

    Private Sub ConnectToOtherMonitor()
        If Screen.AllScreens.Count = 1 Then Exit Sub
        DisconnectForChangeAgent = False
        If CurScreenIndex = -1 Then
            For J1 As Int32 = 0 To Screen.AllScreens.Count - 1
                If Screen.AllScreens(J1).Primary = True Then
                    CurScreenIndex = J1
                    Exit For
                End If
            Next
        End If
        CurScreenIndex += 1
        If CurScreenIndex > Screen.AllScreens.Count - 1 Then
            CurScreenIndex = 0
        End If
        Dim TargetScreen As Screen = Screen.AllScreens(CurScreenIndex)
        Dim FullRect As Rectangle = TargetScreen.Bounds

        Dim CaptureSize As Drawing.Size = New Drawing.Size(FullRect.Width, FullRect.Height)
        Dim CaptureStartPoint As Drawing.Point = New Drawing.Point(FullRect.X, FullRect.Y)

        Try
            RServer.Initialize(LastPort, pLMID, True, False, IPAddress.Parse(LastIP), CaptureStartPoint, CaptureSize)
            RServer.Start()
        Catch ex As Exception
        End Try

        Dim TimerStarter As Double = DateAndTime.Timer
        Dim TimedOut As Boolean
        Do '等RServer啟動
            If RServer.IsRunning = True Then Exit Do
            Application.DoEvents()
            If DateAndTime.Timer - TimerStarter > 7 Then
                TimedOut = True
                Exit Do
            End If
        Loop
        If TimedOut Then
            MsgBox("請 稍 候 片 刻 後 再 嘗試 ...... 其它問題,請 </> <9 連線逾時> 按 [連線] 按鈕, 連線不成功!", vbExclamation)
            Exit Sub
        End If

        RServer.SendMessage("{$$(^_50_'t_)$$}" + MarkResProt + "{$$(^_50_'t_)$$}" + String.Format("W{0}xH{1}", CaptureSize.Width, CaptureSize.Height))
        MarkOnSupport(TargetScreen)

    End Sub

    Private Sub RServer_Load(sender As Object, e As EventArgs) Handles RServer.Load

    End Sub

    Private Sub StartScreenRecord()

        If IsNothing(SR) = False Then
            SR = Nothing
        End If

        SR = ScreenRecorderLib.Recorder.CreateRecorder()

        If IsNothing(ro) Then

            ro = New ScreenRecorderLib.RecorderOptions()
        End If

        ro.IsMp4FastStartEnabled = True
        ro.IsLowLatencyEnabled = True
        ro.RecorderApi = ScreenRecorderLib.RecorderApi.DesktopDuplication

        ro.DisplayOptions = New ScreenRecorderLib.DisplayOptions() With {.MonitorDeviceName = Screen.PrimaryScreen.DeviceName} '顯示選項指定部分屏幕
        ro.MouseOptions = New ScreenRecorderLib.MouseOptions() With {
          .IsMouseClicksDetected = True,
          .MouseClickDetectionColor = "#FF" & Hex(Color.Cyan.R) & Hex(Color.Cyan.G) & Hex(Color.Cyan.B),
          .MouseRightClickDetectionColor = "#FFFFFF00",
          .MouseClickDetectionDuration = 500,
          .MouseClickDetectionRadius = 50
        }

        ro.AudioOptions = New ScreenRecorderLib.AudioOptions() With {
          .IsAudioEnabled = False ' 改TRUE: 錄音混入視頻
        }

        SR.SetOptions(ro)
        SR.Record(GetRecordFileName())


    End Sub

#Disable Warning IDE1006 ' 命名樣式
    Public Function IsSupportScreenRecord() As Boolean
#Enable Warning IDE1006 ' 命名樣式
        Return Convert.ToDouble(Environment.OSVersion.Version.Major & "." & Environment.OSVersion.Version.Minor) > 7
    End Function

    Private Sub RServer_JRemoteServerConnected(ByVal aSender As Object, ByVal aSocketEventArgs As JRemote2.SocketEventArgs) Handles RServer.Connected
        OnSupportConnected()
    End Sub

    Private Sub MarkOnSupport(Optional sc As Screen = Nothing)
        Try
            If IsNothing(sc) Then '第一次顯示 frmmark, 以後不再接收參數sc
                If IsNothing(frmMark) Then
                    frmMark = New SupportBadge()
                    AddHandler frmMark.FormClosed, AddressOf MarkClosed
                End If
                frmMark.TopMost = True
                If IsNothing(sc) Then
                    sc = Screen.PrimaryScreen
                End If
                Dim MarkX As Integer = sc.Bounds.X + sc.Bounds.Width - frmMark.Size.Width
                Dim MarkY As Integer = sc.WorkingArea.Y + sc.WorkingArea.Height - frmMark.Size.Height
                frmMark.Location = New System.Drawing.Point(MarkX, MarkY)
                frmMark.Show()
                Me.Tag = frmMark
            Else '後面不再顯示 frmmark, 只將frmMark 移到參數sc顯示的監視器
                Dim MarkX As Integer = sc.Bounds.X + sc.Bounds.Width - frmMark.Size.Width
                Dim MarkY As Integer = sc.WorkingArea.Y + sc.WorkingArea.Height - frmMark.Size.Height
                frmMark.Location = New Point(MarkX, MarkY)
            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub MarkClosed(sender As Object, e As EventArgs)
        CType(sender, Form).Dispose()
        Me.Tag = Nothing
        frmMark = Nothing
    End Sub

    Private Function GetRecordFileName() As String

        Dim SavePath = GetChatSavePath()

        Try
            If Not IO.Directory.Exists(SavePath) Then
                IO.Directory.CreateDirectory(SavePath)
            End If
        Catch ex As Exception
        End Try
        Dim FileNameVideo As String = SavePath + "\" + Date.Today.ToString("yyyy-MM-dd") + ".mp4"
        Dim cnt As Int32
        Do Until IO.File.Exists(FileNameVideo) = False
            cnt += 1
            FileNameVideo = String.Format(SavePath + "\" + Date.Today.ToString("yyyy-MM-dd") + "-{0}.mp4", Format(cnt, "00"))
        Loop

        Return FileNameVideo
    End Function

    Private Sub RServer_JRemoteServerClosed(sender As Object, e As EventArgs) Handles RServer.Closed
        ChatForm?.FileTx?.ResetForNewSession()
        ChatForm?.CoWatch?.PrimaryLeft()
        If DisconnectForChangeAgent = False Then
            If Me.WindowState <> FormWindowState.Normal Then
                Me.WindowState = FormWindowState.Normal
            End If
        End If
    End Sub

    Private Sub RServer_JRemoteServerDisConnected(sender As Object, e As EventArgs) Handles RServer.Disconnected

    End Sub

    Private Sub ControlEnabled(B As Boolean)
        cmdConnect.Enabled = B
        cmdRefresh.Enabled = B
    End Sub


    Private Sub txtInitMsg_TextChanged(sender As Object, e As EventArgs) Handles txtInitMsg.TextChanged

    End Sub

    Private Sub txtInitMsg_GotFocus(sender As Object, e As EventArgs) Handles txtInitMsg.GotFocus
        If Object.Equals(txtInitMsg.Tag, txtInitMsg.Text) Then
            txtInitMsg.Text = ""
            txtInitMsg.ForeColor = Color.Black
            txtInitMsg.TextAlign = HorizontalAlignment.Left
            txtInitMsg.VerticalAlign = C1.Win.C1Input.VerticalAlignEnum.Top
        End If
    End Sub

    Private Sub txtInitMsg_LostFocus(sender As Object, e As EventArgs) Handles txtInitMsg.LostFocus
        If txtInitMsg.Text.Trim.Length = 0 Then
            txtInitMsg.Text = txtInitMsg.Tag
            txtInitMsg.ForeColor = Color.Gray
            txtInitMsg.TextAlign = HorizontalAlignment.Center
            txtInitMsg.VerticalAlign = C1.Win.C1Input.VerticalAlignEnum.Middle
        End If
    End Sub

#Disable Warning IDE1006 ' 命名樣式
    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
#Enable Warning IDE1006 ' 命名樣式

        cmdRefresh.Enabled = False

        Timer3.Tag = 0
        Timer3.Interval = 1200
        Timer3.Enabled = True



        Dim ClsAgents As New AgentInfo
        Dim AgentList As Dictionary(Of Integer, String()) = ClsAgents.AgentList
        lvAgent.Items.Clear()

        If IsNothing(AgentList) = False Then
            For J1 As Integer = 0 To AgentList.Count - 1
                Dim AgArr = AgentList(J1)
                Dim li As ListViewItem

                li = lvAgent.Items.Add(AgArr(0))
                li.SubItems.AddRange({AgArr(1)})
                li.Tag = {AgArr(2), AgArr(3)}

                If AgArr(1) = "在線" Then
                    lvAgent.FocusedItem = li
                    li.Selected = True
                End If
            Next

            cmdConnect.Enabled = True
        Else
            MsgBox(ClsAgents.ServerState, vbOKOnly + vbCritical)
        End If
    End Sub

#Disable Warning IDE1006 ' 命名樣式
    Private Sub RServer_ReceiveChatMessage(aSender As Object, aMessage As String) Handles RServer.ReceiveChatMessage
#Enable Warning IDE1006 ' 命名樣式
        If ChatForm?.FileTx?.HandleMessage(aMessage) OrElse ChatForm?.CoWatch?.HandlePrimaryMessage(aMessage) Then Exit Sub
        Dim stCommand As String = If(aMessage.LastIndexOf("^_50_'t_") > 4, aMessage.Substring(0, aMessage.LastIndexOf("^_50_'t_") - 4), "")
        Select Case stCommand
            Case "{$$(^_50_'t_)$$}control_command"
                DisconnectedByAgent = True
                DisconnectedNormally = True
                RServer.Stop()

                If Me.WindowState <> FormWindowState.Normal Then
                    Beep()
                    Me.WindowState = FormWindowState.Normal
                End If
                SetForegroundWindow(Me.Handle)


                If IsSupportScreenRecord() Then
                    StopScreenRecord()
                End If
                If IsNothing(Me.Tag) = False Then
                    CType(Me.Tag, Form).Close()
                End If


                If aMessage = "控制由被支援端斷線!" Then
                    MsgBox("客戶(使用者端)已結束服務請求!!!" & vbCrLf & "  顯示◇瀏覽器中心, 主畫面(菜單)...,請[點]◇查看該客戶的握手計數!", vbOKOnly + vbExclamation, MSGChatDBAdministra)
                    Me.Close()
                    Exit Sub
                End If

                If ConfirmYesNo("{後台被支援端通知}  : 使用者(客戶)端<斷線中> ..." + vbCrLf + "  請求重新服務及繼續...,等待使用者連線", , True) = vbNo Then
                    Me.Close()
                    Exit Sub
                End If


            Case "{$$(^_50_'t_)$$}current_state"
                DisconnectForChangeAgent = True
                RServer.Stop()
                For j1 As Integer = 0 To 4
                    Threading.Thread.Sleep(500)
                    If RServer.IsStarted = False Then Exit For
                Next
                Dim newAgentArr As String() = aMessage.Substring(aMessage.LastIndexOf("^_50_'t_") + 12).Split({vbCrLf}, 5, StringSplitOptions.RemoveEmptyEntries)
                Timer2.Tag = newAgentArr
                Timer2.Enabled = True
                Exit Sub


            Case "{$$(^_50_'t_)$$}special_command"
                Dim crCommandStr As String = aMessage.Substring(aMessage.LastIndexOf("^_50_'t_") + 12)
                Try
                    Select Case crCommandStr
                        Case Is = ""
                            Process.Start("cmd.exe")
                        Case Is = "filemgr"
                            Process.Start("explorer.exe")
                        Case Is = "screendetail"
                            Process.Start("desk.cpl")
                        Case Is = "optimizer"
                            Process.Start("msconfig.exe")
                        Case Is = "monitoroff"
                            If Screen.AllScreens.Count > 1 Then
                                DisconnectForChangeAgent = False
                                Try
                                    RServer.Stop()
                                Catch ex As Exception
                                End Try
                                For j1 As Integer = 0 To 4
                                    Threading.Thread.Sleep(500)
                                    If RServer.IsStarted = False Then Exit For
                                Next
                                Timer2.Tag = crCommandStr
                                Timer2.Enabled = True
                            End If
                    End Select
                Catch ex As Exception
                End Try
            Case Else
                If IsNothing(ChatForm) OrElse ChatForm.WindowState <> FormWindowState.Normal Then
                    cmdChat_Click(cmdChat, EventArgs.Empty)
                End If
                ChatForm?.ShowIncoming(AgentName, aMessage)
                ChatForm?.CoWatch?.RelayPrimaryChat(aMessage)
                Exit Sub
        End Select

    End Sub

    Private Sub cmdChat_Click(sender As Object, e As EventArgs) Handles cmdChat.Click

        '檢查連線
        If RServer.IsRunning = False Then
            MsgBox("請你 </> <9 contorl items> 按 [連線] 按鈕,開始連線", vbCritical)
            Exit Sub
        End If

        If IsNothing(ChatForm) Then
            ChatForm = New frmChat
            AddHandler ChatForm.FormClosed, AddressOf ChatForm_Closed
            With ChatForm
                .AgentName = AgentName
                .CusBiznumber = Cusbiznumber
                .Subnumber = Cussubnumber
                .CusCompanyname = CusCompanyname
                .CusName = CusName
                .RServer = RServer
                .FileTx = New FileTransfer(AddressOf RServer.SendMessage, ChatForm, AgentName)
                .FileTx.ConfirmReceive = AddressOf ConfirmReceive
                AddHandler .FileTx.ChannelRequested, AddressOf FileTx_ChannelRequested
                AddHandler .FileTx.Notice, AddressOf ChatForm.AddNotice
                AddHandler .FileTx.ImageMessage, AddressOf ChatForm.AddImage
                .CoWatch = New CoWatchHost(Me, "HelpMe")
                .CoWatch.SendToPrimary = AddressOf RServer.SendMessage
                .CoWatch.PrimaryName = Function() AgentName
                AddHandler .CoWatch.GuestChat, AddressOf ChatForm.ShowIncoming
                AddHandler .CoWatch.Notice, AddressOf ChatForm.AddNotice
            End With
            ChatForm.InitMsg = If(Object.Equals(txtInitMsg.Tag, txtInitMsg.Text), "", txtInitMsg.Text)
            ChatForm.Show()

            Me.WindowState = FormWindowState.Minimized
        Else
            ChatForm.WindowState = FormWindowState.Normal
        End If
    End Sub

    ' The agent asks for the side data channel on its viewer's port.
    Private Sub FileTx_ChannelRequested(token As String)
        DataChannel.ConnectAsync(LastIP, LastPort, token, Me, Sub(ch)
                                                                   If ch IsNot Nothing AndAlso ChatForm IsNot Nothing Then ChatForm.FileTx.Channel = ch
                                                               End Sub)
    End Sub

    Private Function ConfirmReceive(name As String, size As Long) As Boolean
        Using card As New IncomingOfferForm(AgentName, name, size)
            Return card.ShowDialog(ChatForm) = DialogResult.OK
        End Using
    End Function

    Private Sub ChatForm_Closed(sender As Object, e As EventArgs)
        Try
            ChatForm?.FileTx?.Dispose()
            ChatForm?.CoWatch?.Dispose()
            If IsNothing(ChatForm) = False Then ChatForm.Dispose()
        Catch ex As Exception
        End Try
        ChatForm = Nothing
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If connecttrytime > 0 Then
            If DateAndTime.Timer - connecttrytime > 7 Then
                connecttrytime = 0
                RServer.Stop()

                Timer1.Enabled = False

                Cursor.Current = Cursors.Default
                MsgBox("支援連接逾時,或使用者沒有安裝RC Server軟體. 請重新連接支援!", vbExclamation)
                cmdRefresh_Click(cmdRefresh, EventArgs.Empty)
            End If
        End If
    End Sub

#Disable Warning IDE1006 ' 命名樣式
    Private Sub cmdChatHistory_Click(sender As Object, e As EventArgs) Handles cmdChatHistory.Click
#Enable Warning IDE1006 ' 命名樣式
        Dim SavePath As String = GetChatSavePath()
        Try
            Process.Start(SavePath)
        Catch ex As Exception
        End Try

    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick

        If Object.Equals(Timer2.Tag, "monitoroff") Then
            ConnectToOtherMonitor()
            Timer2.Tag = Nothing
            Timer2.Enabled = False
        Else
            Dim newAgentArr = CType(Timer2.Tag, String())
            If IsNothing(newAgentArr) = False Then
                AgentName = newAgentArr(0)
                Dim connectIP As String = newAgentArr(1)
                Dim connectPort As Integer = newAgentArr(2)
                Timer2.Tag = Nothing
                Timer2.Enabled = False
                ConnectToRemoteComputer(AgentName, connectIP, connectPort)
            End If
        End If
    End Sub

    Private Sub Timer3_Tick(sender As Object, e As EventArgs) Handles Timer3.Tick

        If Timer3.Tag > 60 Then
            cmdRefresh.Enabled = True
            Timer3.Tag = 0
            Timer3.Enabled = False
        Else
            Timer3.Tag += 1
        End If

    End Sub

    Private Sub TimerReRun_Tick(sender As Object, e As EventArgs) Handles TimerReRun.Tick
        DisconnectForChangeAgent = False

        If RServer.IsStarted = False Then RServer.Start()
        TimerReRun.Enabled = False


    End Sub

    Private Sub OnSupportConnected()
        Timer1.Enabled = False
        ControlEnabled(False)
        lvAgent.FocusedItem.SubItems(1).Text = "支援中"
        ChatForm?.CoWatch?.PrimaryReturned()
        MarkOnSupport(Nothing)
        RServer.SendMessage("customer_info^_50_'t_" & Cusbiznumber & "^_50_'t_" & Cussubnumber & "^_50_'t_" & CusCompanyname & "^_50_'t_" & CusName)
        Threading.Thread.Sleep(500)
        cmdChat_Click(cmdChat, EventArgs.Empty)
        If IsSupportScreenRecord() Then
            If IsNothing(SR) = False Then
                StopScreenRecord()
            End If
            SR = ScreenRecorderLib.Recorder.CreateRecorder()
            SR.Record(GetRecordFileName())
        End If
    End Sub


End Class
