' Runs the customer's side of a support chat: WebMsg shows message bubbles built by ChatView, and
' the input strip below sends typed text, pasted or captured images, picked or dropped files and
' error logs to the agent. Every sending path first checks for a live link through LinkUp or the
' same RServer/CoWatch tests, and the file, image and log paths also need FileTx. ShowIncoming
' queues messages in mPending until Shown has built the page, then they are replayed in order.
' Closing asks for confirmation while connected, stops the channels and writes the page's html to
' a dated .htm file.
Partial Public Class frmChat

    ''' <summary>
    ''' Used in the window title, in the header PaintHeader draws, and as the sender of the greeting
    ''' bubble shown at Shown.
    ''' </summary>
    Public AgentName As String
    ''' <summary>
    ''' CusBiznumber also works as the customer's sender key: UpdateChat treats any sender equal to
    ''' it as the customer's own message and labels it with company, name and this number.
    ''' </summary>
    Public CusBiznumber, Subnumber, CusCompanyname, CusName As String
    ''' <summary>
    ''' If it is not empty at Shown, it is split into pieces of up to 600 characters, and each piece
    ''' is sent through RServer and shown as the customer's own message.
    ''' </summary>
    Public InitMsg As String

    ''' <summary>
    ''' Closing, Shown and cmdSendMsg_Click use it without a Nothing check, so it must be assigned
    ''' before the form is shown.
    ''' </summary>
    Public RServer As JRemote2.JRemoteServer2
    ''' <summary>
    ''' When Nothing, every file, image and error-log path stops with an information message instead
    ''' of sending.
    ''' </summary>
    Public FileTx As FileTransfer
    Public CoWatch As CoWatchHost

    ''' <summary>
    ''' Stays False until Shown has built the page, shown the greeting and InitMsg, and flushed
    ''' mPending.
    ''' </summary>
    Private mPageReady As Boolean
    ''' <summary>
    ''' Sender and message pairs that arrive before the page is ready, kept in arrival order.
    ''' </summary>
    Private ReadOnly mPending As New List(Of KeyValuePair(Of String, String))

    '지금 상담원과 연결되어 있는가 — 화면 공유(JRemote2) 아니면 같이보기(CoWatch) 통로 어느 하나라도 살아 있으면 참.
    Private Function LinkUp() As Boolean
        ' A CoWatch link counts only when IsPrimaryGone and HasActiveGuests are both true. For
        ' example, with RServer stopped and CoWatch having guests but IsPrimaryGone False, the
        ' result is False.
        LinkUp = (RServer IsNot Nothing AndAlso RServer.IsRunning) OrElse
                 (CoWatch IsNot Nothing AndAlso CoWatch.IsPrimaryGone AndAlso CoWatch.HasActiveGuests)
    End Function

    ''' <summary>
    ''' Any failure while adding to the page is swallowed, so callers such as SendErrorLogs can post
    ''' notices without guarding.
    ''' </summary>
    Public Sub AddNotice(ByVal text As String)
        Try
            ChatView.AppendHtml(WebMsg, ChatView.BuildNotice(text))
        Catch
        End Try
    End Sub

    '상담원이든 사용자(이 PC)든 보낸 그림을 대화창에 띄운다.
    Public Sub AddImage(ByVal isMine As Boolean, ByVal path As String)
        Try
            Dim ItemHTML As String
            If isMine Then
                ' The customer's own image gets the same label UpdateChat gives the customer's
                ' text, with no logo or link.
                ItemHTML = ChatView.BuildBubble(True, CusCompanyname & " " & CusName & " " & CusBiznumber, ChatView.ImageHtml(path), "", "")
            Else
                ' The agent's image gets the logo and home link, like agent text bubbles in
                ' UpdateChat.
                ItemHTML = ChatView.BuildBubble(False, AgentName, ChatView.ImageHtml(path), "https://www.supportdesk.example/logo.png", ChatView.HomeLinkHtml())
                '고객의 답장 메시지가 도착했을때 창의 최소화 상태를 해제한다. - 새로운 메시지의 확인을 위해
                If Me.WindowState = FormWindowState.Minimized Then Me.WindowState = FormWindowState.Normal
            End If
            ChatView.AppendHtml(WebMsg, ItemHTML)
        Catch
        End Try
    End Sub

    '입력칸에 그림이 붙여넣어졌다. 연결돼 있을 때만 미리보기 후 보낸다.
    Private Sub txtMsg_ImagePasted(ByVal img As Image) Handles txtMsg.ImagePasted
        ' Checked before the preview opens, so no preview appears while disconnected.
        If FileTx Is Nothing OrElse Not LinkUp() Then
            MsgBox("상담원과 연결되어 있을 때만 그림을 보낼 수 있습니다.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' The callback checks again because the link can drop while the preview is open. Its
        ' Boolean, False here or SendImage's result, goes back to ImagePastePreview.
        ImagePastePreview.ShowFor(txtMsg, img, Function(toSend As Image) As Boolean
                                                   If FileTx Is Nothing OrElse Not LinkUp() Then
                                                       MsgBox("상담원과 연결되어 있을 때만 그림을 보낼 수 있습니다.", MsgBoxStyle.Information)
                                                       Return False
                                                   End If
                                                   Return FileTx.SendImage(toSend)
                                               End Function)
    End Sub

    Private Sub txtMsg_FilesPasted(ByVal files() As String) Handles txtMsg.FilesPasted
        ' Pasted file lists take the same path as files dropped on the window.
        SendDroppedFiles(files)
    End Sub

    ''' <summary>
    ''' hideOwner comes from the capture menu item chosen in ShowMenu. OnGuard is given to
    ''' RegionCapture only when the link is up at the start; otherwise it is Nothing.
    ''' </summary>
    Private Sub CaptureAndSend(ByVal hideOwner As Boolean)
        Dim OnGuard As Func(Of Boolean) = Nothing
        If FileTx IsNot Nothing AndAlso LinkUp() Then OnGuard = Function() FileTx IsNot Nothing AndAlso LinkUp()
        Dim Shot As Image = RegionCapture.Capture(Me, hideOwner, OnGuard)
        If Shot IsNot Nothing Then
            Try
                ' If the link dropped during capture, only a message is shown, and Finally still
                ' disposes the image.
                If FileTx Is Nothing OrElse Not LinkUp() Then
                    MsgBox("캡처한 그림을 클립보드에 복사했습니다." & vbCrLf &
                           "상담원에게 보내기는 연결된 상태에서만 할 수 있습니다.", MsgBoxStyle.Information)
                    Exit Sub
                End If
                ' Reuses the paste path, so the captured image gets the same preview and second
                ' link check.
                txtMsg_ImagePasted(Shot)
            Finally
                Shot.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds five toolbar buttons and gives them to ChatComposer with txtMsg and the send routine.
    ''' The designer's ToolStrip, Splitter and send button are hidden.
    ''' </summary>
    Private Sub SetupFileButtons()
        Dim FileBtnName As String = "파일 보내기..."
        Dim OKBtnName As String = "받은 파일 폴더"

        Dim FileBtn As New Button With {.Text = FileBtnName}
        Dim OKBtn As New Button With {.Text = OKBtnName}
        ToolTip1.SetToolTip(FileBtn, "상담원에게 파일을 보냅니다. (파일을 이 창 아래쪽에 끌어다 놓아도 됩니다)")
        ToolTip1.SetToolTip(OKBtn, "상담원이 보낸 파일이 저장된 폴더를 엽니다.")

        AddHandler FileBtn.Click, Sub()
                                      PickAndSendFile()
                                  End Sub
        AddHandler OKBtn.Click, Sub()
                                    FileTransfer.OpenReceiveFolder()
                                End Sub

        '화면 캡처 — 버튼을 누르면 메뉴(2개 항목)에서 선택한다.
        Dim CapBtn As New Button With {.Text = "화면 캡처 ▾"}
        ToolTip1.SetToolTip(CapBtn, "화면에서 끌어 고른 부분을 그림으로 상담원에게 보냅니다. 이 창을 숨기고 캡처할지, 그대로 둔 채 캡처할지 고릅니다. (보내기 전에 미리보기)")
        AddHandler CapBtn.Click, Sub()
                                     RegionCapture.ShowMenu(CapBtn, AddressOf CaptureAndSend)
                                 End Sub

        Dim EraseBtn As New Button With {.Text = "지움"}
        ToolTip1.SetToolTip(EraseBtn, "입력 중인 글을 지웁니다. (입력칸 우클릭 [실행취소]로 되살릴 수 있습니다)")
        AddHandler EraseBtn.Click, Sub()
                                       ChatView.ClearInputUndoable(txtMsg)
                                   End Sub
        '오류보내기 — 비정상 동작 기록을 모아 개발사에 보낸다.
        Dim ErrBtn As New Button With {.Text = "오류보내기"}
        ToolTip1.SetToolTip(ErrBtn, "오류 기록의 검토 및 오류 수정을 위해 비정상 동작 기록을 개발사로 보냅니다. 개인정보는 전송되지 않습니다.")
        ' Uses the sender so SendErrorLogs can disable the button that was clicked while the logs
        ' are gathered.
        AddHandler ErrBtn.Click, Sub(senderObj, eventArgs)
                                     SendErrorLogs(CType(senderObj, Button))
                                 End Sub

        ToolStrip1.Visible = False
        Splitter1.Visible = False
        ' The button is hidden, but its Click handler is still the single send routine, called by
        ' ChatComposer and by Enter in txtMsg_KeyDown.
        cmdSendMsg.Visible = False  '보내기 단추는 입력칸 쪽으로 옮겼다(Enter 도 동일).
        PanelMsg.Controls.Add(New ChatComposer(txtMsg, PanelMsg, Sub() cmdSendMsg_Click(cmdSendMsg, EventArgs.Empty), New Control() {FileBtn, CapBtn, OKBtn, EraseBtn, ErrBtn}, "HelpMe"))

        ' Files dropped anywhere on the form go through SendDroppedFiles.
        FileTransfer.AttachFileDrop(AddressOf SendDroppedFiles, Me)
        ' Files dropped onto the page surface as navigations, and WebMsg_Navigating handles them.
        WebMsg.AllowWebBrowserDrop = True
        ChatView.EnableImageMenu(WebMsg)
    End Sub

    '오류보내기: 연결돼 있을 때만 비정상 동작 기록을 모아 보낸다.
    Private Sub SendErrorLogs(btn As Button)
        If FileTx Is Nothing OrElse Not LinkUp() Then
            MsgBox("상담원과 연결되어 있을 때만 비정상 동작 기록을 보낼 수 있습니다.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' Even with a live link, logs are sent only after FileTx reports that the peer supports
        ' it.
        If Not FileTx.PeerSupports Then
            MsgBox("파일 전송 통로가 아직 연결되지 않았습니다. 잠시 후 다시 눌러 주세요.", MsgBoxStyle.Information)
            Exit Sub
        End If
        MsgBox("오류 기록의 검토 및 오류 수정을 위해 비정상 동작 기록을 개발사로 보냅니다." & vbCrLf &
               "개인정보는 전송되지 않습니다.", MsgBoxStyle.Information, "오류보내기")
        ' Disabled so repeated clicks can't start a second gathering while the polling loop below
        ' runs.
        btn.Enabled = False
        Dim OldCursor As Cursor = Cursor.Current
        Try
            AddNotice("📎 비정상 동작 기록을 모으는 중...")
            Dim Failure As String = ""    '모으지 못했을 때의 까닭
            ' The background task reads this local copy, not the form field.
            Dim Company As String = CusCompanyname
            '기다리는 동안 화면이 멈추지 않도록 따로 모은다.
            Dim Gather As Task(Of String) = Task.Run(Function() ErrorLogPack.Build(Company, Failure))
            Cursor.Current = Cursors.WaitCursor
            ' Polls with DoEvents and 15 ms sleeps, so the window keeps painting and handling
            ' events such as incoming messages while the logs are gathered.
            Do While Not Gather.IsCompleted
                Application.DoEvents()
                System.Threading.Thread.Sleep(15)
            Loop
            Cursor.Current = OldCursor
            If Gather.IsFaulted Then
                ' GetBaseException unwraps the AggregateException from the task, so the notice
                ' shows the inner cause.
                AddNotice("📎 비정상 동작 기록을 준비하지 못했습니다: " & Gather.Exception.GetBaseException.Message)
                Exit Sub
            End If
            Dim Pack As String = Gather.Result
            If Pack Is Nothing Then
                AddNotice("📎 " & Failure)
                Exit Sub
            End If
            ' Checked again because gathering can take long enough for the link to drop.
            If FileTx Is Nothing OrElse Not LinkUp() Then
                AddNotice("📎 상담원과 연결이 끊어져 비정상 동작 기록을 보내지 못했습니다.")
                Exit Sub
            End If
            ' Sent without the confirmation step that ConfirmAndSend uses, and the notice appears
            ' only when sending returns True.
            If FileTx.SendWithoutConfirm(Pack) Then
                AddNotice("📎 비정상 동작 기록을 개발사로 보냅니다. 개인정보는 전송되지 않습니다.")
            End If
        Catch ex As Exception
            AddNotice("📎 비정상 동작 기록을 보내지 못했습니다: " & ex.Message)
        Finally
            Cursor.Current = OldCursor
            ' The form can close during the DoEvents loop, so the button is re-enabled only if it
            ' still exists.
            If Not btn.IsDisposed Then btn.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Paint handler for lblInfo, attached in ApplyChatLook. It clears the label to white, draws
    ''' the agent title and the save guide, then a 1 px line on its last row; with Height 64 that
    ''' line is at y = 63.
    ''' </summary>
    Private Sub PaintHeader(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim graph As Graphics = e.Graphics
        graph.Clear(Color.White)

        Using TitleFont As Font = New Font("맑은 고딕", 11, FontStyle.Bold)
            Using GuideFont As Font = New Font("맑은 고딕", 8)
                TextRenderer.DrawText(graph, AgentName & " 상담원과 대화", TitleFont, New Point(14, 8), Color.FromArgb(17, 24, 39), TextFormatFlags.NoPrefix)
                TextRenderer.DrawText(graph, "대화내용은 종료 시 자동 저장되며, [원격지원] 메뉴에서 다시 볼 수 있습니다.", GuideFont, New Point(15, 41), Color.FromArgb(100, 110, 125), TextFormatFlags.NoPrefix)
            End Using
        End Using

        ' 머리 줄 아래 구분선
        Using Pen As Pen = New Pen(Color.FromArgb(229, 231, 235))
            graph.DrawLine(Pen, 0, lblInfo.Height - 1, lblInfo.Width, lblInfo.Height - 1)
        End Using
    End Sub

    '파일 선택 창에서 고른 파일들을 한 번에 보낸다.
    Private Sub PickAndSendFile()
        If FileTx Is Nothing OrElse Not LinkUp() Then
            MsgBox("상담원과 연결되어 있을 때만 파일을 보낼 수 있습니다.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' Multiselect lets several files go to one ConfirmAndSend call.
        Using Dlg As New OpenFileDialog With {.Title = "상담원에게 보낼 파일 선택 (여러 개 선택 가능)", .CheckFileExists = True, .Multiselect = True}
            If Dlg.ShowDialog(Me) = DialogResult.OK Then
                FileTx.ConfirmAndSend(Dlg.FileNames)
            End If
        End Using
    End Sub

    Private Sub SendDroppedFiles(files As String())
        ' An empty or missing list is ignored without any message.
        If files Is Nothing OrElse files.Length = 0 Then Exit Sub
        If FileTx Is Nothing OrElse Not LinkUp() Then
            MsgBox("상담원과 연결되어 있을 때만 파일을 보낼 수 있습니다.", MsgBoxStyle.Information)
            Exit Sub
        End If
        FileTx.ConfirmAndSend(files)
    End Sub

    Private Sub frmChat_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.AgentName & " 상담원과 대화"
        ' Styling runs before SetupFileButtons, and both run before Shown loads the page.
        ApplyChatLook()
        SetupFileButtons()  'dfm24 파일 보내기/받은 파일 폴더 추가 버튼 부착.
    End Sub

    '대화창의 머리 줄, 입력칸, 안내 띠에 색과 글꼴을 입힌다.
    Private Sub ApplyChatLook()
        ' Any styling error is swallowed so the form still loads; the steps after the failing one
        ' are skipped.
        Try
            lblInfo.BackColor = Color.FromArgb(226, 231, 237)
            lblInfo.ForeColor = Color.FromArgb(74, 84, 98)
            PanelMsg.BackColor = Color.White
            ChatView.StyleChatInput(txtMsg, "메시지를 입력하고 Enter 를 누르세요" & vbCrLf & "줄바꿈은 Shift+Enter")
            Dim PillFont As Font = ChatView.PillFont(9.0F, False)
            lblInfo.BackColor = Color.White
            ' Tall enough to hold the title drawn at y 8 and the guide line at y 41.
            lblInfo.Height = 64
            AddHandler lblInfo.Paint, AddressOf PaintHeader
            '대화내용 저장 후 종료 단추
            Dim SaveEndBtn As New Button With {.Text = "대화내용 저장 후 종료", .TabStop = False}
            ChatView.MakePill(SaveEndBtn, False, True, 9.0F)
            ' Placed 10 px from the right edge using the width MakePill gave it; the Top|Right
            ' anchor keeps it there when the window is resized.
            SaveEndBtn.Location = New Point(lblInfo.Width - SaveEndBtn.Width - 10, 5)
            SaveEndBtn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            ToolTip1.SetToolTip(SaveEndBtn, "대화내용을 저장하고 원격지원을 끝냅니다.")
            ' Close goes through frmChat_Closing, so the confirmation and the chat save both
            ' apply.
            AddHandler SaveEndBtn.Click, Sub() Close()
            lblInfo.Controls.Add(SaveEndBtn)
            Label1.BackColor = Color.FromArgb(255, 247, 230)
            Label1.ForeColor = Color.FromArgb(120, 72, 0)
            Label1.Font = PillFont
        Catch
        End Try
    End Sub

    Private Sub frmChat_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim DisconnectByAgent As Boolean
        ' Unlike LinkUp, any active CoWatch guests count here, whatever IsPrimaryGone says.
        Dim BothOK As Boolean = (CoWatch IsNot Nothing AndAlso CoWatch.HasActiveGuests)

        If Me.RServer.IsStarted OrElse BothOK Then
            If DisconnectedByAgent = False Then
                ' Answering No cancels the close before anything is stopped or saved.
                If (ConfirmYesNo("상담원과 연결중입니다. 창을 닫으면 연결이 끊어집니다. 원격지원을 종료하시겠습니까?", "확인", False)) = Windows.Forms.DialogResult.No Then
                    e.Cancel = True
                    Exit Sub
                Else
                    DisconnectByAgent = True
                End If
            End If
            ' Set before the channels are stopped, both when the user confirmed and when
            ' DisconnectedByAgent was already set.
            DisconnectedNormally = True
            If CoWatch IsNot Nothing Then CoWatch.StopAll()
            If Me.RServer.IsStarted Then
                ' The end: message gets 500 ms before the server is stopped.
                Me.RServer.SendMessage("end:")
                Threading.Thread.Sleep(500)
                Me.RServer.Stop()
            End If
            '원격지원 종료를 최종적으로 확인하고 진행중인 녹화 중지
            frmRServer.StopAnyScreenRecord()
        End If

        ' Pending transfers are cancelled with this reason whenever RServer is no longer started.
        If (Not Me.FileTx Is Nothing) AndAlso (Not Me.RServer.IsStarted) Then FileTx.CancelAll("대화창을 닫아 멈췄습니다.")

        If Not Me.WebMsg.Document Is Nothing Then
            Dim coll As HtmlElementCollection = Me.WebMsg.Document.GetElementsByTagName("html")

            If Not coll Is Nothing AndAlso coll.Count > 0 Then
                ' Only the first html element's outer markup is saved, which is the whole
                ' displayed conversation.
                Dim myHTML As String = coll(0).OuterHtml  'HTML 코드 수집
                Dim chatsavepath As String = GetChatSavePath()

                Dim filepath As String = chatsavepath & "\" & Date.Today.ToString("yyyy-MM-dd") & ".htm"

                Dim i As Integer = 0
                ' If the plain name and the (1) name both already exist, the loop ends on the (2)
                ' name, so earlier saves from the same day are never overwritten.
                While (System.IO.File.Exists(filepath))
                    i += 1 '같은 날짜의 파일이 존재하면 파일이름끝에 (1),(2),(3) 같은 형태로 일련번호 더해주기
                    filepath = String.Format(chatsavepath & "\" & Date.Today.ToString("yyyy-MM-dd") & "({0}).htm", i)
                End While

                System.IO.File.WriteAllText(filepath, myHTML, System.Text.Encoding.UTF8)
            End If
        End If

        ' When the user confirmed the close rather than the agent ending the session, the whole
        ' application exits here.
        If DisconnectedByAgent = False Then
            If DisconnectByAgent Then
                DisconnectedNormally = True
                System.Windows.Forms.Application.Exit()
                Exit Sub
            End If
        End If

        ' Otherwise the form that hosts RServer is restored from minimized.
        Dim OwnForm As System.Windows.Forms.Form = If(RServer IsNot Nothing, RServer.FindForm(), Nothing)
        If OwnForm IsNot Nothing Then OwnForm.WindowState = FormWindowState.Normal
    End Sub

    Private Sub frmChat_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        WebMsg.DocumentText = ChatView.BuildChatPage()
        ' The page must be ready before the greeting is appended, so this waits with a limit of
        ' 3000.
        ChatView.WaitReady(WebMsg, 3000)

        Me.UpdateChat(Me.AgentName, "안녕하세요. 한결CS 입니다." & vbCrLf &
                     "무엇을 도와드릴까요?" & vbCrLf &
                     "하단에 문의사항 쓰신 후 엔터키를 치거나 [보내기] 단추를 눌러주세요.")

        If IsNothingOrEmpty(Me.InitMsg) = False Then
            ' 첫번째 상담사분으로부터 받은 메시지를 화면이랑 고객의 화면으로 전송
            For Each piece As String In ChatView.SplitForSend(Me.InitMsg, 600)
                Me.RServer.SendMessage(piece)
                Me.UpdateChat(CusBiznumber, piece)
            Next
        End If

        '창이 뜨기 전에 도착해 쌓아 둔 메시지를 이제 표시한다.
        mPageReady = True
        For Each pending As KeyValuePair(Of String, String) In mPending
            UpdateChat(pending.Key, pending.Value)
        Next
        mPending.Clear()
    End Sub

    '대화 문서가 준비됐으면 바로 표시하고, 아니면 쌓아 두었다가 창이 뜬 뒤 표시한다.
    Public Sub ShowIncoming(ByVal sender As String, ByVal msg As String)
        If mPageReady Then
            UpdateChat(sender, msg)
        Else
            mPending.Add(New KeyValuePair(Of String, String)(sender, msg))
        End If
    End Sub

    ''' <summary>
    ''' On Error Resume Next makes a failing step be skipped while the rest still runs, so an
    ''' incoming message never raises an error to the caller.
    ''' </summary>
    Public Sub UpdateChat(ByVal sender As String, ByVal msg As String)
        On Error Resume Next

        Dim IsItMe As Boolean = (sender = CusBiznumber)
        Dim item_name As String

        If IsItMe Then
            item_name = CusCompanyname & " " & CusName & " " & sender
        Else
            item_name = sender
            ' An agent message arriving while the window is minimized or not on top beeps,
            ' restores the window, makes it TopMost and flashes it 3 times.
            If (Me.WindowState = FormWindowState.Minimized) OrElse IsMeOnTop(Me) = False Then
                Beep()
                If (Me.WindowState = FormWindowState.Minimized) Then Me.WindowState = FormWindowState.Normal
                If Me.GetTopLevel = False Then
                    Me.SetTopLevel(True)
                End If
                Me.TopMost = True
                clsFlashWindow.FlashWindow(Me.Handle, True, False, 3)
            End If
        End If

        Dim ItemHTML As String
        If IsItMe Then
            ItemHTML = ChatView.BuildBubble(True, item_name, ChatView.MessageToHtml(msg), "", "")
        Else
            ItemHTML = ChatView.BuildBubble(False, item_name, ChatView.MessageToHtml(msg), "https://www.supportdesk.example/logo.png",
                                            ChatView.HomeLinkHtml)
        End If
        ChatView.AppendHtml(WebMsg, ItemHTML)

        ' TopMost is cleared once the bubble is added, so the window comes forward but doesn't
        ' stay above other windows.
        If Me.TopMost Then Me.TopMost = False
    End Sub

    Private Sub cmdSendMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSendMsg.Click
        ' 붙여넣어 둔 그림이 남아 있으면 먼저 보낸다.
        ImagePastePreview.SendPending(txtMsg)
        If Me.txtMsg.Text.Trim.Length <> 0 Then
            Dim hasFirst As Boolean = Me.RServer.IsRunning
            Dim hasGuests As Boolean = CoWatch IsNot Nothing AndAlso CoWatch.HasActiveGuests
            ' Like Closing, this counts CoWatch guests without the IsPrimaryGone test that LinkUp
            ' uses.
            If hasFirst OrElse hasGuests Then
                ' 긴 메시지는 600자 단위로 나누어 차례대로 보낸다.
                Dim Pieces As List(Of String) = ChatView.SplitForSend(Me.txtMsg.Text, 600)
                ' The text is cleared before sending, so an Enter handled during DoEvents finds
                ' nothing to send again; when no channel is up, it beeps and keeps the text.
                Me.txtMsg.Text = ""
                For Each piece As String In Pieces
                    If hasFirst Then Me.RServer.SendMessage(piece)
                    ' Each piece is broadcast whenever CoWatch exists, even when only RServer is
                    ' running.
                    If CoWatch IsNot Nothing Then CoWatch.BroadcastCustomerChat(piece)
                    Application.DoEvents()
                    UpdateChat(CusBiznumber, piece)
                    ' The 100 ms pause between pieces applies only when the message was split.
                    If Pieces.Count > 1 Then
                        System.Threading.Thread.Sleep(100)
                    End If
                Next
            Else
                Beep()
            End If
            Me.txtMsg.Select()
        End If
    End Sub

    Private Sub txtMsg_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMsg.KeyDown
        ' 엔터키를 치면 전송하기 (단, Shift+Enter, Ctrl+Enter 는 제외)
        If e.KeyCode = Keys.Enter Then
            ' With Ctrl or Shift held, Enter is left to the text box and adds a line break instead
            ' of sending.
            If My.Computer.Keyboard.CtrlKeyDown = False AndAlso My.Computer.Keyboard.ShiftKeyDown = False Then
                ' Suppressing the key keeps the Enter from putting a line break into the text
                ' before it is sent.
                e.SuppressKeyPress = True
                e.Handled = True
                Call Me.cmdSendMsg_Click(Me.cmdSendMsg, System.EventArgs.Empty)
            End If
        End If
    End Sub

    Private Sub PanelMsg_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PanelMsg.Paint

    End Sub

    Private Sub WebMsg_DocumentCompleted(ByVal sender As System.Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebMsg.DocumentCompleted

    End Sub

    Private Sub WebMsg_NewWindow(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WebMsg.NewWindow
        ' ChatView decides what happens when the page tries to open a new window.
        ChatView.HandleNewWindow(WebMsg, e)
    End Sub

    Private Sub WebMsg_Navigating(sender As Object, e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebMsg.Navigating
        ' Files dropped on the page are handed to SendDroppedFiles through BeginInvoke, so its
        ' checks and confirmation run after the Navigating handler has returned.
        ChatView.HandleNavigating(e, Sub(files) BeginInvoke(Sub() SendDroppedFiles(files)))
    End Sub
End Class
