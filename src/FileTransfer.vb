' Moves files and pictures between two PCs over a shared line, marking every control line with a
' prefix so it can be told apart from chat. A send is offered, accepted or rejected by the
' receiver, streamed as numbered 64 KB chunks over the fast channel with at most 32
' unacknowledged, and then closed by an end line carrying a SHA-256 hash that the receiver checks
' before answering ok or fail. Only one outgoing and one incoming transfer exist at a time (mOut
' and mIn); extra sends wait in mQueue. The UI-thread timer drives chunk pumping and every
' timeout. Any failure cancels the whole file rather than resuming it.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' 연결(릴레이 채팅)을 타고 작은 파일을 주고받는 전송단.
''' 채팅과 파일 조각이 같은 줄(통로)을 쓰므로, 텍스트에는 'ftx:' 머리말을 붙여
''' 채팅과 섞이지 않게 하고 받는쪽에서 떼어 낸다.
''' 전송은 조각 단위 + 조용한 서로 확인 + 끝난 뒤 지문 검사, 실패는 처음부터 다시
''' </summary>
Public Class FileTransfer
    Implements IDisposable

    ''' <summary>
    ''' HandleMessage returns False for any line that lacks this prefix, so ordinary chat text
    ''' passes through to the caller untouched.
    ''' </summary>
    Public Const Prefix As String = "ftx:"

    ''' <summary>
    ''' The sender reads the file in pieces of this size, so only the last chunk can be shorter.
    ''' </summary>
    Private Const ChunkSize As Integer = 65536   '파일 조각 크기(64KB)
    ''' <summary>
    ''' In-flight limit: 32 × 65,536 = 2,097,152 bytes may be sent but not yet acknowledged before
    ''' PumpOutgoing waits for acks.
    ''' </summary>
    Private Const WindowSize As Integer = 32      '한 번에 보낼 수 있는 조각 수(= 약 2MB)
    ''' <summary>
    ''' 20 × 1024 × 1024 = 20,971,520 bytes. SendImage checks the encoded picture bytes against it,
    ''' and OnOffer checks an incoming picture offer's declared size against it.
    ''' </summary>
    Private Const MaxImageBytes As Long = 20 * 1024 * 1024        '자르거나 압축한 뒤 기준, 20MB
    ''' <summary>
    ''' Measured against LastProgress in mTimer_Tick, for both an accepted outgoing file and an
    ''' incoming file.
    ''' </summary>
    Private Const StallSeconds As Integer = 60    '전송 중 이 시간(초) 동안 진행이 없으면 멈춘다

    ''' <summary>
    ''' Used directly for hello and dc lines, and by SafeSend as the fallback when the fast channel
    ''' is not open.
    ''' </summary>
    Private ReadOnly mSend As Action(Of String)
    ''' <summary>
    ''' Marshals work onto the UI thread with BeginInvoke, and serves as the fallback owner window
    ''' when UiOwner is not usable.
    ''' </summary>
    Private ReadOnly mInvoker As Control
    Private ReadOnly mPeerLabel As String
    '기본은 mInvoker(메인 창).각 탭이 자신의 창을 가리키게 한다 — 안 그러면 다른 탭에서 파일을
    '보낼 때 창의 주인이 달라져 창 화면과 컨트롤 소유권이 어긋나며 통로가 죽는다.
    Public Property UiOwner As Form
    'PeerSupports는 열린 빠른 통로가 있는지로 판단한다(상대 버전 신고는 신뢰하지 않는다).
    Public ReadOnly Property PeerSupports As Boolean
        Get
            ' True only while a channel object is set and reports open, so every send entry point
            ' refuses work until the channel exists.
            Return (mChannel IsNot Nothing AndAlso mChannel.IsOpen)
        End Get
    End Property

    '빠른 전송 통로(DataChannel).열리면 채팅에 'ftx:' 줄을 타지 않고 이 통로로 보낸다.
    Private WithEvents mChannel As DataChannel
    ''' <summary>
    ''' Setting a channel swaps the WithEvents field, which moves the TextReceived, DataReceived and
    ''' Closed handlers to the new object.
    ''' </summary>
    Public Property Channel As DataChannel
        Get
            Return mChannel
        End Get
        Set(value As DataChannel)
            ' The old channel is closed only when a different object replaces it; assigning the
            ' same channel again leaves it open.
            If (mChannel IsNot Nothing) AndAlso (Not Object.ReferenceEquals(mChannel, value)) Then
                Dim old As DataChannel = mChannel
                ' The field is cleared before Close, so the WithEvents handlers are already
                ' detached when the old channel closes, and mChannel_Closed (CancelAll plus
                ' ChannelClosed) does not run for it.
                mChannel = Nothing
                old.Close()           '다른 통로로 바뀌면 묵은 통로를 닫는다
            End If

            mChannel = value
            If value IsNot Nothing Then Log("빠른 전송 통로 연결됨")
        End Set
    End Property

    '상대가 인사(hello)를 보냈다(값은 상대 버전)
    Public Event PeerHello(version As String)
    Public Event PcInfoReceived(text As String)

    '받은 파일 기록(접속 동안).보낸이가 끊겨도 내려받을 수 있도록 모아 둔다.
    Public ReadOnly TransferLog As New List(Of String)

    ''' <summary>
    ''' Adds one line in the form "HH:mm  kind: name (size)". The lock matches the one in
    ''' ResetForNewSession, and any exception is swallowed so logging can never break a transfer.
    ''' </summary>
    Private Sub AddLog(kind As String, name As String, size As Long)
        Try
            SyncLock TransferLog
                TransferLog.Add(DateTime.Now.ToString("HH:mm") & "  " & kind & ": " & name & " (" & FormatSize(size) & ")")
            End SyncLock
        Catch
        End Try
    End Sub

    'PC 정보 요약을 상대에게 보낸다(Base64로 감싸 보낸다)
    Public Sub SendPcInfo(text As String)
        If String.IsNullOrEmpty(text) Then Return
        ' The text is wrapped in Base64 of its UTF-8 bytes, so any '|' or line break inside it
        ' cannot disturb the '|' split in HandleMessage.
        SafeSend(Prefix & "pcinfo|" & Convert.ToBase64String(Encoding.UTF8.GetBytes(text)))
    End Sub


    '상대가 빠른 전송 통로를 요청했다(값은 본체가 처리하는 연결 토큰)
    Public Event ChannelRequested(token As String)
    '통로가 끊겼다 — 본체가 전송단과 연결탭 창을 닫는다
    Public Event ChannelClosed()

    '받기 결정이 필요할 때 묻는다(파일명·크기 전달).
    'ConfirmReceive가 Nothing이거나 True를 돌려주면 받고, False를 돌려주면 'ftx:reject|id|no'로 거절한다.
    Public Property ConfirmReceive As Func(Of String, Long, Boolean)

    Public Event Notice(text As String)
    '이미지(그림) 메시지.isMine=내가 보냄, path=그 PC에 있는 파일 경로 ... 본체가 탭을 찾아 채팅창에 붙인다
    Public Event ImageMessage(isMine As Boolean, path As String)

    '전송 중 조각을 짤막하게 나눠 보내고 받고, 일정 주기로 끊김을 살피는 타이머
    Private WithEvents mTimer As Timer

    ''' <summary>
    ''' The single active send. It is set by StartOutgoing and cleared by ok, CancelOutgoing or
    ''' CancelAll; while it is set, new sends are queued or refused.
    ''' </summary>
    Private mOut As OutgoingFile
    ''' <summary>
    ''' The single active receive. It is set by StartIncoming and cleared by OnEnd or
    ''' CancelIncoming; while it is set, every new offer gets the reply busy.
    ''' </summary>
    Private mIn As IncomingFile
    ''' <summary>
    ''' Holds the id of an offer waiting for the user's answer. While it is set, other offers are
    ''' rejected as busy, and the timer rejects this one with timeout after 65 seconds.
    ''' </summary>
    Private mPendingOfferId As String
    ''' <summary>
    ''' Full paths waiting to be sent. SendNextQueued takes them one at a time, and ContinueQueue
    ''' resumes it after each file ends.
    ''' </summary>
    Private ReadOnly mQueue As New Queue(Of String)
    '큰 파일(50MB 이상)을 보낼 때는 압축할지 사용자에게 묻는다(압축은 선택)
    Public Const AskZipMinBytes As Long = 50L * 1024 * 1024
    '받기 제안을 받은 시각(답을 기다리는 시간 초과 판단용)
    Private mPendingSince As DateTime
    '열려 있는 받기 제안 창
    Private mOfferCard As IncomingOfferForm
    ''' <summary>
    ''' The timer adds 5 seconds to this, so an unanswered offer is rejected after 65 seconds.
    ''' </summary>
    Private Const OfferTimeoutSeconds As Integer = 60        '받기 제안에 답을 기다리는 시간(초)
    ''' <summary>
    ''' Counted from OutgoingFile.LastProgress, which starts when the file is offered; once 90
    ''' seconds pass without an accept, the send is cancelled and the peer told.
    ''' </summary>
    Private Const AcceptWaitSeconds As Integer = 90           '보낸 뒤 받는쪽 답을 얼마나 기다리나

    Public Sub New(send As Action(Of String), invoker As Control, peerLabel As String)
        mSend = send
        mInvoker = invoker
        mPeerLabel = peerLabel
        ' A Windows Forms timer, so Tick runs on the UI thread every 30 ms. It is started by
        ' StartOutgoing, OnOffer and StartIncoming, and stopped when idle or by CancelAll.
        mTimer = New Timer With {.Interval = 30}
    End Sub


    '전송 중인지(보내기·받기·받기 제안 대기)
    Public ReadOnly Property IsBusy As Boolean
        Get
            ' Also true while an offer waits for a decision, not only while bytes are moving.
            Return (mOut IsNot Nothing OrElse mIn IsNot Nothing OrElse mPendingOfferId IsNot Nothing)
        End Get
    End Property

    '빠른 전송 통로가 켜지기 전에 상대와 인사한다(버전 2).
    Public Sub SendHello()
        ' Always sent over the plain line through mSend, because it is meant to go out before the
        ' fast channel exists.
        mSend(Prefix & "hello|2")
    End Sub

    '파일 하나 보내기(확인창 없이).
    Public Function SendFile(path As String) As Boolean
        ' Skips the queue and the dialog; it returns False with a warning if another send is
        ' already running.
        Return StartOutgoing(path, False)
    End Function

    '확인창에서 고른 목록을 보낸다 — 한 개면 그대로, 여러 개나 큰 파일이면 묻는다.
    Public Sub ConfirmAndSend(paths As IEnumerable(Of String))
        ' Inputs are normalized to full paths with duplicates removed (ordinal, case-sensitive).
        ' Folders are only counted, and a path that throws while being checked is skipped.
        Dim files As New List(Of String)
        Dim folderCount As Integer = 0
        If paths IsNot Nothing Then
            For Each p In paths
                If String.IsNullOrEmpty(p) Then Continue For
                Try
                    If File.Exists(p) Then
                        Dim fp = Path.GetFullPath(p)
                        If Not files.Contains(fp) Then files.Add(fp)
                    ElseIf Directory.Exists(p) Then
                        folderCount += 1
                    End If
                Catch
                End Try
            Next
        End If

        ' With nothing sendable, the warning says whether folders were the reason.
        If files.Count = 0 Then
            Warn(If(folderCount > 0, "폴더는 보낼 수 없습니다. 폴더 안의 파일을 골라 주세요.", "보낼 파일을 찾을 수 없습니다."))
            Return
        End If
        If Not PeerSupports Then
            Warn("파일 전송 통로가 아직 연결되지 않았습니다." & vbCrLf & "잠시 후 다시 시도해 주세요. 계속 안 되면 " & mPeerLabel & " 쪽 프로그램이 예전 버전일 수 있습니다.")
            Return
        End If

        Dim zipIt As Boolean = False
        Dim bigSingle As Long = 0
        ' A file whose length cannot be read stays at 0, so it never triggers the size question on
        ' its own.
        If files.Count = 1 Then
            Try : bigSingle = New FileInfo(files(0)).Length : Catch : End Try
        End If
        ' For example, two files, or one 60 MB file (at least 52,428,800 bytes), open the dialog;
        ' a single 10 MB file is queued as is.
        If files.Count >= 2 OrElse bigSingle >= AskZipMinBytes Then
            '확인창을 띄워, 압축해 하나로 묶어 보낼지 고르게 한다
            Using dlg As New FileSendConfirmForm(files, folderCount)
                Dim owner As Form = GetOwnerForm()
                Dim r As DialogResult = If(owner IsNot Nothing, dlg.ShowDialog(owner), dlg.ShowDialog())
                If r <> DialogResult.OK Then Return
                zipIt = dlg.ZipSelected
            End Using
        ElseIf folderCount > 0 Then
            RaiseNotice("📎 폴더 " & folderCount & "개는 보낼 수 없어 뺐습니다. (폴더는 안의 파일을 골라 주세요)")
        End If

        ' Zipping turns the whole selection into a single queue entry, and so a single offer.
        If zipIt Then
            Dim zip As String = MakeZip(files)
            If zip Is Nothing Then Return        '압축 실패(이유를 알렸다)
            mQueue.Enqueue(zip)
        Else
            For Each f In files : mQueue.Enqueue(f) : Next
        End If
        ' 보내는 중이면 창을 올리지 않고 알림줄로 안내 — 끝난 뒤 이어진다
        If mOut IsNot Nothing Then
            RaiseNotice("📎 지금 보내는 파일이 끝나면 이어서 보냅니다. (남은 파일 " & mQueue.Count & "개)")
        Else
            SendNextQueued()
        End If
    End Sub

    '그림 등으로 자동 보낼 때 — 확인창 없이 조용히 보낸다.
    '열린 빠른 통로가 없으면 false를 돌려주며 경고를 띄운다.
    Public Function SendWithoutConfirm(path As String) As Boolean
        ' Used for automatic sends: no zip question and no size question. The file still goes
        ' through the queue, so it waits behind a running send.
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then
            Warn("보낼 파일을 찾을 수 없습니다.") : Return False
        End If
        If Not PeerSupports Then
            Warn("파일 전송 통로가 아직 연결되지 않았습니다." & vbCrLf & "잠시 후 다시 시도해 주세요. 계속 안 되면 " & mPeerLabel & " 쪽 프로그램이 예전 버전일 수 있습니다.")
            Return False
        End If
        mQueue.Enqueue(path)
        If mOut IsNot Nothing Then
            RaiseNotice("📎 지금 보내는 파일이 끝나면 이어서 보냅니다. (남은 파일 " & mQueue.Count & "개)")
        Else
            SendNextQueued()
        End If
        Return True
    End Function

    '큐의 다음 파일 하나를 보낸다. 시작이 실패했는데 통로가 끊겼다면 남은 여러 개를 묻지 않기 위해 큐를 비운다.
    Private Sub SendNextQueued()
        ' Files that fail to start, such as a deleted path, are skipped, and the loop stops at the
        ' first file that starts. If the channel dropped, the rest of the queue is discarded so
        ' the user is not warned once per file.
        If mOut IsNot Nothing Then Return
        Do While mQueue.Count > 0
            Dim nextPath = mQueue.Dequeue()
            If StartOutgoing(nextPath, False) Then Exit Do
            If Not PeerSupports Then mQueue.Clear() : Exit Do
        Loop
    End Sub

    '지금 보내던 파일이 끝났으면, 큐에 남은 파일을 잇는다
    Private Sub ContinueQueue()
        ' Posting rather than calling means the next file starts on the UI thread after the
        ' current handler unwinds. If BeginInvoke throws, the queue is left as it is.
        If mQueue.Count = 0 Then Return
        Try
            mInvoker.BeginInvoke(New Action(AddressOf SendNextQueued))
        Catch
        End Try
    End Sub

    '여러 파일을 임시 압축 파일 하나로 묶는다(변조 없이 - 있는 그대로).
    '만든 압축 파일 경로를 돌려준다.압축을 완전히 마친 뒤에 보낸다(그동안 커서를 대기 모양으로 둔다).
    Private Function MakeZip(files As List(Of String)) As String
        Try
            ' All zips go to one folder under the system temp path. Files in it last written more
            ' than a day ago are deleted first, and a file that cannot be deleted is ignored.
            Dim dir As String = Path.Combine(Path.GetTempPath(), "LanvibexCS_zip")
            Directory.CreateDirectory(dir)
            '하루 넘은 임시 압축 파일은 좀 치운다(오래 모이지 않게)
            For Each old In Directory.GetFiles(dir)
                Try
                    If File.GetLastWriteTime(old) < DateTime.Now.AddDays(-1) Then File.Delete(old)
                Catch
                End Try
            Next
            ' For example, a.txt, b.txt and c.txt give the base name "a 외 2개.zip"; UniquePath adds
            ' " (1)" and so on if that name is taken.
            Dim baseName As String = Path.GetFileNameWithoutExtension(files(0)) &
                                      If(files.Count > 1, " 외 " & (files.Count - 1) & "개", "")
            Dim zp As String = UniquePath(Path.Combine(dir, baseName & ".zip"))

            RaiseNotice("📎 압축하는 중... (" & files.Count & "개)")
            '백그라운드에서 압축을 만들고, 끝날 때까지 커서를 대기 모양으로 해 둔다
            Dim working = Threading.Tasks.Task.Run(Sub() WriteZip(zp, files))
            Dim oldCursor As Cursor = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
            Do Until working.IsCompleted
                Application.DoEvents()
                Threading.Thread.Sleep(15)
            Loop
            Cursor.Current = oldCursor

            ' A failed task leaves a partial zip, which is deleted. The root exception is rethrown
            ' into the Catch below, which warns and returns Nothing.
            If working.IsFaulted Then
                Try : File.Delete(zp) : Catch : End Try
                Throw working.Exception.GetBaseException()
            End If
            Return zp
        Catch ex As Exception
            Warn("압축 파일을 만들지 못했습니다. " & ex.Message)
            Return Nothing
        End Try
    End Function

    '파일들을 zip으로 적는다. 같은 이름이 있으면 (2)(3)을 덧붙이며, 원래 시각을 유지한다.
    Private Shared Sub WriteZip(zp As String, files As List(Of String))
        ' CreateNew throws if the path already exists; UniquePath picked a free name beforehand.
        Using fs As New FileStream(zp, FileMode.CreateNew, FileAccess.Write)
            Using z As New System.IO.Compression.ZipArchive(fs, System.IO.Compression.ZipArchiveMode.Create, False, Encoding.UTF8)
                ' Entry names must differ (case-insensitive). Two report.pdf files from different
                ' folders become report.pdf and report (2).pdf.
                Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each filePath In files
                    Dim entryName As String = Path.GetFileName(filePath)
                    Dim k As Integer = 2
                    Do While used.Contains(entryName)
                        entryName = Path.GetFileNameWithoutExtension(filePath) & " (" & k & ")" & Path.GetExtension(filePath)
                        k += 1
                    Loop
                    used.Add(entryName)

                    Dim ent = z.CreateEntry(entryName, System.IO.Compression.CompressionLevel.Optimal)
                    ' Copying the source file's modification time is best effort; a failure leaves
                    ' the entry's default time.
                    Try : ent.LastWriteTime = File.GetLastWriteTime(filePath) : Catch : End Try
                    ' ReadWrite sharing lets files that another program holds open still be read.
                    Using src As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using dst As Stream = ent.Open()
                            src.CopyTo(dst)
                        End Using
                    End Using
                Next
            End Using
        End Using
    End Sub

    '파일 끌어다 놓기 — 컨트롤 각각에 'WebBrowser를 빼고' 끌어다 놓기를 직접 붙인다.
    '[WebBrowser 호환 모드]를 켜면 한 WebBrowser의 드롭이
    '부모 컨트롤로 전파되는 경로가 막혀 — 인터넷 화면 위에서는 같은 창의
    'RichTextBox로 끌어다 놓아도 묵살될 수 있다. 컨트롤 개별 부착은 부모 경유에 기대지 않아
    '모든 경우에 받아들인다. ConditionalWeakTable로 중복 부착을 막고, onFiles는
    '컨트롤 생명주기에 엮여 누수 없음
    Private Shared ReadOnly DropAttached As New Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    ''' <summary>
    ''' Each root and every descendant control is hooked, except WebBrowser controls and their
    ''' children.
    ''' </summary>
    Public Shared Sub AttachFileDrop(onFiles As Action(Of String()), ParamArray roots() As Control)
        If roots Is Nothing Then Return
        For Each r In roots
            AttachDropOne(r, onFiles)
        Next
    End Sub

    ''' <summary>
    ''' Handlers are added only once per control, but the recursion into children always runs, so
    ''' calling this again after new controls are added hooks only those.
    ''' </summary>
    Private Shared Sub AttachDropOne(c As Control, onFiles As Action(Of String()))
        If c Is Nothing OrElse TypeOf c Is WebBrowser Then Return
        Dim existing As Object = Nothing
        If Not DropAttached.TryGetValue(c, existing) Then
            DropAttached.Add(c, True)
            Try
                ' Turned off so the RichTextBox does not take the drop itself and the handlers
                ' below receive it.
                If TypeOf c Is RichTextBox Then DirectCast(c, RichTextBox).EnableAutoDragDrop = False
                c.AllowDrop = True
                ' The copy cursor is shown only when the drag carries a file list; anything else
                ' shows no drop.
                Dim de As DragEventHandler = Sub(s, e) e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
                AddHandler c.DragEnter, de
                AddHandler c.DragOver, de
                AddHandler c.DragDrop, Sub(s, e)
                                           Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
                                           If files Is Nothing OrElse files.Length = 0 Then Return
                                           ' The callback is posted, so onFiles (which may open a
                                           ' dialog) runs after the drag-and-drop handler has
                                           ' returned.
                                           Try : c.BeginInvoke(New Action(Sub() onFiles(files))) : Catch : End Try
                                       End Sub
            Catch
            End Try
        End If
        For Each ch As Control In c.Controls
            AttachDropOne(ch, onFiles)
        Next
    End Sub

    '그림(사진)을 보낸다.큰 그림은 1600px 이하로 줄이고 용량을 줄여 보낸다(PNG·JPEG 중 작아지는 쪽).
    '이미 줄여진 그림을 바이트로 만들어 '대화그림' 폴더에 두고, 일반 전송(선제안 → 조각 전송 → 확인) 그대로 보낸다.
    '받은 그림은 PC의 '대화그림' 폴더에 저장하고, 채팅창에 그림으로 붙인다.
    Public Function SendImage(img As Image) As Boolean
        ' Refused while any send is running, instead of being queued like files.
        If img Is Nothing Then Return False
        If Not PeerSupports Then
            Warn("그림 전송 통로가 아직 연결되지 않았습니다." & vbCrLf & "잠시 후 다시 시도해 주세요. 계속 안 되면 " & mPeerLabel & " 쪽 프로그램이 예전 버전일 수 있습니다.")
            Return False
        End If
        If mOut IsNot Nothing Then
            Warn("파일을 보내는 중입니다. 끝난 뒤 다시 보내 주세요.")
            Return False
        End If
        Dim imgPath As String
        Try
            Dim ext As String = Nothing
            ' The encoded bytes are written to the chat picture folder under a timestamped name,
            ' and that copy, not the original image, is what gets offered.
            Dim bytes = EncodeImage(img, ext)
            If bytes.Length > MaxImageBytes Then
                Warn("그림이 너무 큽니다. 잘라서 작게 만든 뒤 보내 주세요.")
                Return False
            End If
            Dim dir = GetChatImageFolder()
            imgPath = UniquePath(Path.Combine(dir, "보낸그림_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ext))
            File.WriteAllBytes(imgPath, bytes)
        Catch ex As Exception
            Warn("그림을 준비하지 못했습니다." & vbCrLf & ex.Message) : Return False
        End Try

        ' Shown in the chat as mine as soon as the offer goes out, without waiting for the peer's
        ' ok.
        If Not StartOutgoing(imgPath, True) Then Return False
        RaiseImage(True, imgPath)
        Return True
    End Function

    '그림을 알맞게 줄여 바이트로 만든다.1600px 이하로 줄이고 PNG·JPEG 중 작은 것을 고른다.ext로 확장자도 돌려준다.
    Public Shared Function EncodeImage(img As Image, ByRef ext As String) As Byte()
        Dim w = img.Width, h = img.Height
        ' The longer side is capped at 1600 px. For example, 4000×3000 gives scale 0.4 and
        ' 1600×1200; 800×600 gives scale 1 and stays unchanged.
        Dim scale = Math.Min(1.0, 1600.0 / Math.Max(w, h))
        Dim nw = Math.Max(1, CInt(w * scale)), nh = Math.Max(1, CInt(h * scale))
        ' A 24-bit canvas cleared to white means transparent areas come out white in both formats.
        Using bmp As New Bitmap(nw, nh, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.White)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                g.DrawImage(img, 0, 0, nw, nh)
            End Using
            Dim png As Byte()
            Using ms As New MemoryStream()
                bmp.Save(ms, ImageFormat.Png) : png = ms.ToArray()
            End Using
            Dim jpg As Byte()
            Using ms As New MemoryStream()
                ' First throws if no JPEG encoder is installed; SendImage's Try turns that into a
                ' warning.
                Dim jc = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
                Using ep As New EncoderParameters(1)
                    ep.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 85L)
                    bmp.Save(ms, jc, ep)
                End Using
                jpg = ms.ToArray()
            End Using
            ' PNG is kept unless it exceeds 1.3 times the JPEG size. A 130 KB PNG against a 100 KB
            ' JPEG keeps PNG; 200 KB against 100 KB picks JPEG.
            If png.Length <= jpg.Length * 1.3 Then ext = ".png" : Return png
            ext = ".jpg" : Return jpg
        End Using
    End Function

    '그림을 저장하는 폴더 — 받은파일 밑 '대화그림'(없으면 만든다)
    Public Shared Function GetChatImageFolder() As String
        ' If creating the folder fails, the path is still returned, and the later file write
        ' reports the error.
        Dim dir As String = Path.Combine(GetReceiveFolder(), "대화그림")
        Try
            If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Catch
        End Try
        Return dir
    End Function

    ''' <summary>
    ''' The receiver refuses picture offers whose name does not end in one of these five extensions.
    ''' </summary>
    Private Shared Function IsImageName(name As String) As Boolean
        Dim ext As String = Path.GetExtension(name).ToLowerInvariant()
        Return ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp"
    End Function

    Private Sub RaiseImage(isMine As Boolean, p As String)
        ' Exceptions from event handlers are swallowed, so a broken chat view cannot stop a
        ' transfer.
        Try : RaiseEvent ImageMessage(isMine, p) : Catch : End Try
    End Sub

    'isImage=True면 그림 전송(완료 후 채팅창에 그림.제안 문구는 '그림'으로만 표시).
    Private Function StartOutgoing(path As String, isImage As Boolean) As Boolean
        If Not PeerSupports Then
            Warn("파일 전송 통로가 아직 연결되지 않았습니다." & vbCrLf & "잠시 후 다시 시도해 주세요. 계속 안 되면 " & mPeerLabel & " 쪽 프로그램이 예전 버전일 수 있습니다.")
            Return False
        End If
        If mOut IsNot Nothing Then
            Warn(If(isImage, "파일(그림)을 보내는 중입니다. 끝난 뒤 다시 보내 주세요.", "이미 파일을 보내는 중입니다. 끝난 뒤 다시 보내 주세요."))
            Return False
        End If
        Dim fi As FileInfo
        Try
            fi = New FileInfo(path)
            If Not fi.Exists Then Warn("파일을 찾을 수 없습니다." & vbCrLf & path) : Return False
        Catch ex As Exception
            Warn("파일을 열 수 없습니다." & vbCrLf & ex.Message) : Return False
        End Try

        ' The file is opened and the hash started here, before anything is offered, so a file that
        ' cannot be read never reaches the peer.
        Dim out As New OutgoingFile()
        Try
            out.Id = NewId()
            out.FullPath = fi.FullName
            out.Name = fi.Name
            out.Size = fi.Length
            out.IsImage = isImage
            ' 다른 프로그램이 파일 앞부분을 잠깐 쓰고 있을 수 있으므로, 서로 쓰는 것까지는 막지 않는다
            out.Stream = New FileStream(fi.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            out.Hasher = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
            ' Ceiling division. 65,537 bytes give 2 chunks. A 0-byte file gives 0 chunks, so
            ' PumpOutgoing sends end, with the hash of no data, right after the accept.
            out.TotalChunks = (out.Size + ChunkSize - 1) \ ChunkSize
        Catch ex As Exception
            If out.Stream IsNot Nothing Then out.Stream.Dispose()
            If out.Hasher IsNot Nothing Then out.Hasher.Dispose()
            Warn("파일을 읽을 수 없습니다. 다른 프로그램에서 쓰고 있으면 닫고 다시 시도해 주세요." & vbCrLf & ex.Message) : Return False
        End Try
        ' Assigned before the progress window exists, so the window's cancel handler finds this
        ' transfer in mOut.
        mOut = out

        ' 진행 창을 띄운다.
        ' 취소하면 이 파일만이 아니라, 이어서 보낼 예정이던 파일도 함께 멈춘다.
        out.Ui = New TransferProgressForm(True, If(isImage, "그림", out.Name), out.Size)
        AddHandler out.Ui.CancelRequested, Sub()
                                               ' The queue is counted and cleared before
                                               ' cancelling, so CancelOutgoing's ContinueQueue has
                                               ' nothing left to start.
                                               Dim rest = mQueue.Count
                                               mQueue.Clear()
                                               CancelOutgoing(True, "보내기를 취소했습니다." & If(rest > 0, " (남은 파일 " & rest & "개도 보내지 않음)", ""))
                                           End Sub
        out.Ui.SetStatus(If(isImage, "보내는 중...", mPeerLabel & "이(가) 받을지 기다리는 중..."))
        ShowUi(out.Ui)

        Log("보내기 제안: " & out.Name & " (" & FormatSize(out.Size) & ") id=" & out.Id & If(isImage, " [그림]", "") & " 통로=" & If(mChannel IsNot Nothing AndAlso mChannel.IsOpen, "열림", "없음"))

        ' The line has the form offer|id|size|Base64(name), plus |img for pictures. Base64 keeps
        ' any '|' in the file name from breaking the split.
        SafeSend(Prefix & "offer|" & out.Id & "|" & out.Size & "|" & Convert.ToBase64String(Encoding.UTF8.GetBytes(out.Name)) & If(isImage, "|img", ""))
        If Not isImage Then RaiseNotice(String.Format("📎 파일 보내기 요청: {0} ({1})", out.Name, FormatSize(out.Size)))

        ' Starts the timer that enforces the 90-second accept wait.
        mTimer.Start()
        Return True
    End Function

    ''' <summary>
    ''' Called on accept, on every ack and on every tick, so chunks are sent again as acks arrive
    ''' and the channel's queue drains.
    ''' </summary>
    Private Sub PumpOutgoing()
        Dim out As OutgoingFile = mOut
        If out Is Nothing OrElse Not out.Accepted Then Return
        Try
            ' Three limits stop sending: no chunks left, 32 unacknowledged chunks (for example
            ' NextSeq 40 with AckedCount 8), or 32 frames still queued in the channel.
            Do While out.NextSeq < out.TotalChunks AndAlso (out.NextSeq - out.AckedCount) < WindowSize AndAlso mChannel IsNot Nothing AndAlso mChannel.PendingFrames < WindowSize
                Dim buf As Byte() = New Byte(ChunkSize - 1) {}
                Dim got As Integer = 0
                ' Stream.Read may return fewer bytes than asked, so it loops until the chunk is
                ' full or the file ends.
                Do While got < ChunkSize
                    Dim n As Integer = out.Stream.Read(buf, got, ChunkSize - got)
                    If n <= 0 Then Exit Do
                    got += n
                Loop
                If got <= 0 Then Exit Do
                ' Hashes exactly the bytes sent, in order, matching what the receiver hashes as it
                ' writes.
                out.Hasher.AppendData(buf, 0, got)
                If mChannel Is Nothing OrElse Not mChannel.IsOpen Then Throw New IOException("빠른 전송 통로가 끊어졌습니다.")
                mChannel.SendData(out.Id, out.NextSeq, buf, got)
                out.NextSeq += 1
            Loop
            ' End goes out once, only after every chunk is acknowledged. Resetting LastProgress
            ' gives the peer's ok or fail a fresh 60-second stall window.
            If (Not out.EndSent) AndAlso out.AckedCount >= out.TotalChunks Then
                out.EndSent = True
                out.LastProgress = Now
                ' 모든 조각이 확인됐다.상대의 최종 확인을 기다리는 동안 "확인 중..." 으로 바뀐다.
                If Not out.IsImage Then out.Ui.SetStatus("확인 중...")
                SafeSend(Prefix & "end|" & out.Id & "|" & ToHex(out.Hasher.GetHashAndReset()))
            End If
        Catch ex As Exception
            ' Any read or send error tells the peer cancel here; CancelOutgoing is passed False so
            ' the peer does not get a second cancel.
            SafeSend(Prefix & "cancel|" & out.Id)
            CancelOutgoing(False, "파일을 읽다가 문제가 생겨 보내기를 멈췄습니다. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing mOut first makes repeated calls return early, so a transfer ends only once however
    ''' many paths cancel it.
    ''' </summary>
    Private Sub CancelOutgoing(notifyPeer As Boolean, reason As String)
        Dim out As OutgoingFile = mOut
        If out Is Nothing Then Return
        mOut = Nothing
        Log("보내기 멈춤: " & out.Name & " - " & reason)
        If notifyPeer Then SafeSend(Prefix & "cancel|" & out.Id)
        Try : out.Stream.Dispose() : out.Hasher.Dispose() : Catch : End Try
        If out.Ui IsNot Nothing Then out.Ui.Finish(False, reason, Nothing)
        RaiseNotice(If(out.IsImage, "🖼 그림 보내기 : ", "📎 " & out.Name & " : ") & reason)
        ContinueQueue()       '남은 파일을 이어서 보낸다
    End Sub

    ''' <summary>
    ''' Parse errors and negative sizes are rejected as bad, an offer during another receive or
    ''' pending decision as busy, and picture offers skip the question.
    ''' </summary>
    Private Sub OnOffer(id As String, sizeText As String, nameB64 As String, isImage As Boolean)
        Dim size As Long
        Dim name As String
        Try
            size = Long.Parse(sizeText)
            ' The name is decoded and reduced to a bare file name, so no folder part sent by the
            ' peer reaches the save path.
            name = SafeFileName(Encoding.UTF8.GetString(Convert.FromBase64String(nameB64)))
        Catch
            SafeSend(Prefix & "reject|" & id & "|bad") : Return
        End Try

        If mIn IsNot Nothing OrElse mPendingOfferId IsNot Nothing Then
            SafeSend(Prefix & "reject|" & id & "|busy") : Return
        End If
        If size < 0 Then
            SafeSend(Prefix & "reject|" & id & "|bad") : Return
        End If

        If isImage Then
            '그림 전송 — 크기·확장자를 확인하고, 묻지 않고 바로 받는다(PC '대화그림' 폴더에 저장)
            If size > MaxImageBytes OrElse Not IsImageName(name) Then
                SafeSend(Prefix & "reject|" & id & "|bad") : Return
            End If
            StartIncoming(id, size, name, True)
            Return
        End If

        mPendingOfferId = id
        mPendingSince = Now
        Log("받기 제안: " & name & " (" & FormatSize(size) & ") id=" & id)
        mTimer.Start()
        '받을지는 UI 스레드에서 묻는다
        PostToUi(Sub() AskAccept(id, size, name))
    End Sub

    '받을지 묻는다. ConfirmReceive가 묻는 방법을 제공하면 묻고, 없으면 바로 받는다.
    Private Sub AskAccept(id As String, size As Long, name As String)
        ' The offer may have been cancelled by the peer or timed out between posting and running.
        If mPendingOfferId <> id Then Return       '이미 취소됐을 수 있음
        If ConfirmReceive IsNot Nothing Then
            DecideOffer(id, size, name, ConfirmReceive(name, size))
        Else
            DecideOffer(id, size, name, True)
        End If
    End Sub

    '열려 있는 받기 제안 창이 있으면 닫는다(상대가 취소했거나, 시간이 지났거나, 다른 감지 경로와 겹치지 않게)
    Private Sub CloseOfferCard()
        ' The field is cleared before closing, so a second call finds Nothing; errors while
        ' closing are ignored.
        Dim f As IncomingOfferForm = mOfferCard
        mOfferCard = Nothing
        If f IsNot Nothing Then
            Try : f.CloseQuietly() : Catch : End Try
        End If
    End Sub

    '수락/거절 결과를 처리한다
    Private Sub DecideOffer(id As String, size As Long, name As String, ok As Boolean)
        ' Checked again because ConfirmReceive can block, for example with a dialog, long enough
        ' for the timer to reject the offer with timeout; a late answer is then dropped.
        If mPendingOfferId <> id Then Return
        mPendingOfferId = Nothing

        Log("받기 " & If(ok, "수락", "거절") & ": " & name & " id=" & id)

        If Not ok Then
            SafeSend(Prefix & "reject|" & id & "|no")
            RaiseNotice("📎 파일을 받지 않았습니다: " & name)
            Return
        End If

        '받기 시작 전에 저장 공간을 확인해 둔다.없으면 파일이 손상되므로 거절한다(50MB 여유).
        Try
            ' A receive needs the file size plus 50 MB free; a 1 GB offer needs at least 1.05 GB
            ' on that drive. If the drive query fails, the check is skipped and receiving goes
            ' ahead.
            Dim root = Path.GetPathRoot(GetReceiveFolder())
            Dim free = New DriveInfo(root).AvailableFreeSpace
            If free < size + (50L * 1024 * 1024) Then
                SafeSend(Prefix & "reject|" & id & "|space")
                Warn(String.Format("저장 공간이 모자라 받을 수 없습니다.{0}필요: {1}{0}남은 공간({2}): {3}", vbCrLf, FormatSize(size), root, FormatSize(free)))
                Return
            End If
        Catch
        End Try

        StartIncoming(id, size, name, False)
    End Sub

    '실제로 받기 시작.isImage면 그림('대화그림' 폴더에 저장 후 채팅창에 표시)
    Private Sub StartIncoming(id As String, size As Long, name As String, isImage As Boolean)
        Dim inc As New IncomingFile()
        Try
            inc.Id = id
            inc.Name = name
            inc.Size = size
            inc.IsImage = isImage

            '같은 이름 파일이 있을 때 (2)(3)을 붙인다.끝날 때 실제 이름으로 바뀐다
            ' 그림은 '대화그림' 폴더에 '받은그림_날짜.확장자'로 저장.
            If isImage Then name = "받은그림_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & Path.GetExtension(name).ToLowerInvariant()
            Dim dir = If(isImage, GetChatImageFolder(), GetReceiveFolder())
            ' Data goes to FinalPath plus a suffix and is renamed at the end. UniquePath checks
            ' both names, so a partly received file never collides with another.
            inc.FinalPath = UniquePath(Path.Combine(dir, name))
            inc.TempPath = inc.FinalPath & ".받는중"
            inc.Stream = New FileStream(inc.TempPath, FileMode.Create, FileAccess.Write, FileShare.None)
            inc.Hasher = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
        Catch ex As Exception
            ' On failure the peer gets reject io. Pictures fail without a warning to the user.
            If inc.Stream IsNot Nothing Then inc.Stream.Dispose()
            SafeSend(Prefix & "reject|" & id & "|io")
            If Not isImage Then Warn("받은 파일을 저장할 수 없습니다." & vbCrLf & ex.Message)
            Return
        End Try
        ' Set before accept is sent, so the first chunk finds mIn.
        mIn = inc

        '그림은 진행 창을 띄우지 않고 조용히 받는다.
        If Not isImage Then
            inc.Ui = New TransferProgressForm(False, name, size)
            AddHandler inc.Ui.CancelRequested, Sub()
                                                   CancelIncoming(True, "받기를 취소했습니다.")
                                               End Sub
            inc.Ui.SetStatus("받는 중...")
            ShowUi(inc.Ui)
        End If

        SafeSend(Prefix & "accept|" & id)
        mTimer.Start()
        ' A 0-byte file gets no chunks, so the progress bar is set once here and the next line to
        ' arrive is end.
        If size = 0 AndAlso inc.Ui IsNot Nothing Then inc.Ui.SetProgress(0)    '빈 파일은 끝 줄만 온다
    End Sub

    '빠른 전송 통로로 온 텍스트
    Private Sub mChannel_TextReceived(text As String) Handles mChannel.TextReceived
        ' Channel text goes through the same parser as lines from the plain line.
        HandleMessage(text)
    End Sub

    '빠른 전송 통로로 온 파일 조각
    Private Sub mChannel_DataReceived(id As String, seq As Long, data As Byte()) Handles mChannel.DataReceived
        OnData(id, seq, data)
    End Sub

    '빠른 전송 통로가 끊겼다
    Private Sub mChannel_Closed() Handles mChannel.Closed
        Log("빠른 전송 통로 끊어짐")
        ' The field is cleared before CancelAll, so any sends made while cancelling fall back to
        ' the plain line, and the handlers are detached from the closed channel.
        mChannel = Nothing
        CancelAll("빠른 전송 통로가 끊어져 멈췄습니다.")
        RaiseEvent ChannelClosed()
    End Sub

    Private Sub OnData(id As String, seq As Long, bytes As Byte())
        Dim inc As IncomingFile = mIn
        ' Chunks for an unknown or finished id are dropped, for example leftovers arriving after a
        ' cancel.
        If inc Is Nothing OrElse inc.Id <> id Then Return
        Try
            ' Chunks must arrive strictly in order. A gap or a repeat cancels the whole file,
            ' because nothing is ever resent.
            If seq <> inc.ExpectSeq Then
                SafeSend(Prefix & "cancel|" & id)
                CancelIncoming(False, "자료 순서가 맞지 않아 받기를 멈췄습니다. 다시 보내 달라고 해 주세요.")
                Return
            End If
            inc.Stream.Write(bytes, 0, bytes.Length)
            inc.Hasher.AppendData(bytes)
            inc.Received += bytes.Length
            inc.ExpectSeq += 1
            inc.LastProgress = Now
            ' Each chunk is acknowledged by its own seq, which the sender turns into AckedCount =
            ' seq + 1.
            SafeSend(Prefix & "ack|" & id & "|" & seq)
            If inc.Ui IsNot Nothing Then inc.Ui.SetProgress(inc.Received)
        Catch ex As Exception
            SafeSend(Prefix & "cancel|" & id)
            CancelIncoming(False, "받은 파일을 저장하다가 문제가 생겼습니다. " & ex.Message)
        End Try
    End Sub

    Private Sub OnEnd(id As String, hash As String)
        Dim inc As IncomingFile = mIn
        If inc Is Nothing OrElse inc.Id <> id Then Return
        ' Cleared first, so chunks or a repeated end for this id are ignored from now on.
        mIn = Nothing
        Try
            inc.Stream.Dispose()
            Dim actualHash As String = ToHex(inc.Hasher.GetHashAndReset())
            inc.Hasher.Dispose()
            ' Both the byte count and the hash must match, with the hex compared ignoring case.
            ' 65,536 bytes received against a declared 100,000 fail even if the hashes agree.
            If inc.Received <> inc.Size OrElse Not String.Equals(actualHash, hash, StringComparison.OrdinalIgnoreCase) Then
                TryDelete(inc.TempPath)
                Log("받은 파일 검사 실패(깨짐): " & inc.Name)
                SafeSend(Prefix & "fail|" & id & "|hash")
                If inc.Ui IsNot Nothing Then inc.Ui.Finish(False, "받은 파일이 깨졌습니다. 다시 보내 달라고 해 주세요.", Nothing)
                RaiseNotice(If(inc.IsImage, "🖼 받은 그림이 깨져 지웠습니다.", "📎 " & inc.Name & " : 받은 파일이 깨져 지웠습니다."))
                Return
            End If
            Log("받기 완료: " & inc.Name & " (" & FormatSize(inc.Size) & ")")
            ' File.Move throws if FinalPath was taken meanwhile; the Catch then deletes the temp
            ' file and answers fail io.
            File.Move(inc.TempPath, inc.FinalPath)   ' 받는중 파일을 실제 이름으로 바꾼다
            ' ok goes out only after the file is in place, so the sender's success really means
            ' the file was saved.
            SafeSend(Prefix & "ok|" & id)
            AddLog(If(inc.IsImage, "받은 그림", "받은 파일"), Path.GetFileName(inc.FinalPath), inc.Size)
            If inc.IsImage Then
                '그림은 조용히 채팅창에 붙인다(진행 창도 알림줄도 없음)
                RaiseImage(False, inc.FinalPath)
                Return
            End If
            inc.Ui.Finish(True, "받았습니다.", inc.FinalPath)
            Dim doneText As String = String.Format("📎 파일을 받았습니다: {0} ({1})", Path.GetFileName(inc.FinalPath), FormatSize(inc.Size))
            ' 실행 파일로 보이는 경우 대화 로그에 경고를 붙인다
            If IsRiskyFile(inc.FinalPath) Then doneText &= "  ※ 실행 파일입니다. 요청한 파일이 맞을 때만 여세요."
            RaiseNotice(ChatView.FileNoticeText(doneText, inc.FinalPath))
        Catch ex As Exception
            TryDelete(inc.TempPath)
            Log("받은 파일 저장 실패: " & inc.Name & " - " & ex.Message)
            RaiseNotice("📎 " & inc.Name & " : 받은 파일을 저장하지 못했습니다. " & ex.Message)
            SafeSend(Prefix & "fail|" & id & "|io")
            If inc.Ui IsNot Nothing Then inc.Ui.Finish(False, "받은 파일을 저장하지 못했습니다. " & ex.Message, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The partial temp file is always deleted; nothing is kept for resuming.
    ''' </summary>
    Private Sub CancelIncoming(notifyPeer As Boolean, reason As String)
        Dim inc As IncomingFile = mIn
        If inc Is Nothing Then Return
        mIn = Nothing
        Log("받기 멈춤: " & inc.Name & " - " & reason)
        If notifyPeer Then SafeSend(Prefix & "cancel|" & inc.Id)
        Try : inc.Stream.Dispose() : inc.Hasher.Dispose() : Catch : End Try
        TryDelete(inc.TempPath)
        If inc.Ui IsNot Nothing Then inc.Ui.Finish(False, reason, Nothing)
        RaiseNotice(If(inc.IsImage, "🖼 그림 받기 : ", "📎 " & inc.Name & " : ") & reason)
    End Sub

    '들어온 한 줄을 처리한다.전송 관련이면 True를 돌려준다
    Public Function HandleMessage(message As String) As Boolean
        If message Is Nothing OrElse Not message.StartsWith(Prefix, StringComparison.Ordinal) Then Return False
        ' For example, "ftx:ack|1a2b3c4d|5" splits into ack, 1a2b3c4d and 5. Lines with missing
        ' fields throw, and the Catch logs them.
        Dim parts = message.Substring(Prefix.Length).Split("|"c)
        Try
            Select Case parts(0)
                Case "hello"
                    RaiseEvent PeerHello(If(parts.Length > 1, parts(1), ""))
                Case "pcinfo"
                    If parts.Length > 1 Then RaiseEvent PcInfoReceived(Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))))
                Case "dc"
                    RaiseEvent ChannelRequested(parts(1))
                Case "offer"
                    OnOffer(parts(1), parts(2), parts(3), parts.Length > 4 AndAlso parts(4) = "img")
                Case "accept"
                    ' Every reply is matched against the current transfer's id, so replies about
                    ' an older, cancelled transfer are ignored.
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then
                        mOut.Accepted = True
                        Log("상대가 수락: " & mOut.Name & " id=" & mOut.Id)
                        mOut.LastProgress = Now
                        mOut.Ui.SetStatus("보내는 중...")
                        PumpOutgoing()
                    End If
                Case "reject"
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then
                        Dim why = If(parts.Length > 2, parts(2), "")
                        Dim reasonText As String
                        Select Case why
                            Case "busy" : reasonText = mPeerLabel & "이(가) 다른 파일을 받는 중이라 보내지 못했습니다."
                            Case "space" : reasonText = mPeerLabel & " 컴퓨터에 저장 공간이 모자라 보내지 못했습니다."
                            Case "timeout" : reasonText = mPeerLabel & "이(가) 답하지 않아 보내지 못했습니다."
                            Case "io" : reasonText = mPeerLabel & " 컴퓨터에 저장할 수 없어 보내지 못했습니다."
                            Case Else : reasonText = mPeerLabel & "이(가) 받지 않았습니다."
                        End Select
                        CancelOutgoing(False, reasonText)
                    End If
                Case "ack"
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then
                        Dim upTo As Long = Long.Parse(parts(2))
                        ' AckedCount only grows, so a late or repeated ack cannot move it back.
                        If upTo + 1 > mOut.AckedCount Then mOut.AckedCount = upTo + 1
                        mOut.LastProgress = Now
                        ' Progress is capped at the file size: two acks on a 100,000-byte file
                        ' give 131,072, shown as 100,000.
                        mOut.Ui.SetProgress(Math.Min(mOut.Size, mOut.AckedCount * ChunkSize))
                        PumpOutgoing()
                    End If
                Case "end"
                    OnEnd(parts(1), parts(2))
                Case "ok"
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then
                        ' mOut is cleared before cleanup, so the queue can start the next file
                        ' straight away.
                        Dim sent As OutgoingFile = mOut
                        mOut = Nothing
                        sent.Stream.Dispose() : sent.Hasher.Dispose()
                        AddLog(If(sent.IsImage, "보낸 그림", "보낸 파일"), sent.Name, sent.Size)
                        If sent.IsImage Then
                            '그림은 진행 창을 닫고 알림줄 없이 조용히 마무리
                            sent.Ui.Finish(True, "보냈습니다.", Nothing)
                            ' The picture's progress window is closed at once; a file's window
                            ' stays open showing the result.
                            sent.Ui.Close()
                        Else
                            sent.Ui.Finish(True, "보냈습니다.", Nothing)
                            RaiseNotice(String.Format("📎 파일을 보냈습니다: {0} ({1})", sent.Name, FormatSize(sent.Size)))
                        End If
                        ContinueQueue()
                    End If
                Case "fail"
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then CancelOutgoing(False, If(parts.Length > 2 AndAlso parts(2) = "hash", "전송 중 자료가 깨졌습니다. 다시 보내 주세요.", mPeerLabel & " 컴퓨터에 저장하지 못했습니다."))
                Case "cancel"
                    ' A cancel id may belong to the outgoing file, the incoming file or a pending
                    ' offer, so all three are checked.
                    If mOut IsNot Nothing AndAlso mOut.Id = parts(1) Then CancelOutgoing(False, mPeerLabel & "이(가) 취소했습니다.")
                    If mIn IsNot Nothing AndAlso mIn.Id = parts(1) Then CancelIncoming(False, mPeerLabel & "이(가) 보내기를 취소했습니다.")
                    If mPendingOfferId = parts(1) Then
                        mPendingOfferId = Nothing
                        CloseOfferCard()
                        RaiseNotice("📎 " & mPeerLabel & "이(가) 파일 보내기를 취소했습니다.")
                    End If
            End Select
        Catch ex As Exception
            Log("처리 오류(" & parts(0) & "): " & ex.Message)
        End Try
        ' True for every prefixed line, even unknown commands or ones that failed, so the caller
        ' never shows them as chat.
        Return True
    End Function

    '전송을 모두 멈춘다(연결 끊김·창 닫힘 — 통로는 건드리지 않고 전송만 중단한다)
    Public Sub CancelAll(Optional reason As String = "연결이 끊어져 멈췄습니다.")
        If mPendingOfferId IsNot Nothing OrElse mOut IsNot Nothing OrElse mIn IsNot Nothing Then
            Log("모두 멈춤: " & reason)
        End If
        ' Cleared before CancelOutgoing, whose ContinueQueue would otherwise start the next file.
        mQueue.Clear()                    '끊어진 세션에서 대기 중인 파일 전송이 되살아나지 않게
        mPendingOfferId = Nothing
        CloseOfferCard()
        ' The peer is not told (False), since the connection is usually already gone.
        CancelOutgoing(False, reason)
        CancelIncoming(False, reason)
        mTimer.Stop()
    End Sub

    '새 접속마다 쓸 깨끗한 전송단 상태
    Public Sub ResetForNewSession()
        SyncLock TransferLog
            TransferLog.Clear()
        End SyncLock
        ' Clears the log, stops every transfer, then closes the channel without raising
        ' ChannelClosed.
        CancelAll("새 연결이 시작되어 멈췄습니다.")
        Channel = Nothing
    End Sub

    '연결이 정해졌으면 빠른 전송 통로를 요청한다
    Public Sub RequestChannel(token As String)
        ' Goes through mSend, because the channel it asks for does not exist yet.
        mSend(Prefix & "dc|" & token)
    End Sub

    Private Sub mTimer_Tick(sender As Object, e As EventArgs) Handles mTimer.Tick
        ' Stops itself when nothing is pending, so an idle transfer unit uses no timer ticks.
        If mOut Is Nothing AndAlso mIn Is Nothing AndAlso mPendingOfferId Is Nothing Then mTimer.Stop() : Return

        If mPendingOfferId IsNot Nothing Then
            If (Now - mPendingSince).TotalSeconds > (OfferTimeoutSeconds + 5) Then
                Dim id As String = mPendingOfferId
                mPendingOfferId = Nothing
                CloseOfferCard()
                Log("받기 제안 시간 초과 id=" & id)
                SafeSend(Prefix & "reject|" & id & "|timeout")
                RaiseNotice("📎 답이 없어 파일을 받지 않았습니다.")
            End If
        End If

        ' Before the accept, LastProgress still holds the offer time, so this measures the wait
        ' for an answer.
        If mOut IsNot Nothing AndAlso Not mOut.Accepted AndAlso (Now - mOut.LastProgress).TotalSeconds > AcceptWaitSeconds Then
            CancelOutgoing(True, mPeerLabel & "이(가) 답하지 않아 보내기를 멈췄습니다.")
        End If

        ' Sends more chunks as the channel's PendingFrames count falls, even when no new ack has
        ' arrived.
        PumpOutgoing()     'PendingFrames의 감소에 맞춰 다음 조각을 보낸다

        ' After the accept, LastProgress moves with each ack and with the end line, so 60 seconds
        ' of silence from the peer stops the send.
        If mOut IsNot Nothing AndAlso mOut.Accepted AndAlso (Now - mOut.LastProgress).TotalSeconds > StallSeconds Then
            CancelOutgoing(True, "응답이 없어 보내기를 멈췄습니다.")
        End If
        ' Measured from the last chunk, or from the start if none has come.
        If mIn IsNot Nothing AndAlso (Now - mIn.LastProgress).TotalSeconds > StallSeconds Then
            CancelIncoming(True, "자료가 오지 않아 받기를 멈췄습니다.")
        End If
    End Sub

    '받는 파일을 모으는 폴더.우선 파일 옆의 '받은파일' 폴더를 쓰고, 권한이 없으면
    '문서 폴더로 돌린다.
    Public Shared Function GetReceiveFolder() As String
        ' Each folder is probed by actually writing a file. If neither folder is writable, the
        ' folder next to the program is returned anyway and the later write reports the error.
        Dim nearFolder As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "받은파일")
        If CanWrite(nearFolder) Then Return nearFolder
        Dim docsFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "엔택스CS 받은파일")
        If CanWrite(docsFolder) Then Return docsFolder
        Return nearFolder
    End Function

    ''' <summary>
    ''' Creates the folder if needed, then writes and deletes an empty probe file; any exception
    ''' means not writable.
    ''' </summary>
    Private Shared Function CanWrite(folder As String) As Boolean
        Try
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Dim probe As String = Path.Combine(folder, "~쓰기확인.tmp")
            File.WriteAllText(probe, "") : File.Delete(probe)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub OpenReceiveFolder()
        ' The path is quoted so folders with spaces open correctly.
        Try : Process.Start("explorer.exe", """" & GetReceiveFolder() & """") : Catch : End Try
    End Sub

    Private Shared Function SafeFileName(name As String) As String
        ' Forward slashes are turned into backslashes first, so GetFileName strips every folder
        ' part: "../docs/a.txt" gives a.txt.
        name = Path.GetFileName((If(name, "")).Replace("/"c, "\"c))
        For Each c In Path.GetInvalidFileNameChars() : name = name.Replace(c, "_"c) : Next
        name = name.Trim().TrimEnd("."c)
        If name.Length = 0 Then name = "받은파일"
        ' Long names keep their extension: a 200-character name ending in .pdf becomes its first
        ' 146 characters plus .pdf, 150 in all.
        If name.Length > 150 Then
            Dim ext As String = Path.GetExtension(name)
            name = name.Substring(0, 150 - ext.Length) & ext
        End If
        Return name
    End Function

    Private Shared Function UniquePath(p As String) As String
        ' The partial-download name counts as taken too. If a.txt exists, a (1).txt is tried, then
        ' a (2).txt, and after 9999 tries a timestamp is appended.
        If Not File.Exists(p) AndAlso Not File.Exists(p & ".받는중") Then Return p
        Dim dir = Path.GetDirectoryName(p), bn = Path.GetFileNameWithoutExtension(p), ext = Path.GetExtension(p)
        For i As Integer = 1 To 9999
            Dim c As String = Path.Combine(dir, $"{bn} ({i}){ext}")
            If Not File.Exists(c) AndAlso Not File.Exists(c & ".받는중") Then Return c
        Next
        Return Path.Combine(dir, bn & "_" & DateTime.Now.ToString("yyyyMMddHHmmss") & ext)
    End Function

    ''' <summary>
    ''' Used only to add a caution to the received-file notice; no file is blocked.
    ''' </summary>
    Private Shared ReadOnly RiskyExt As String() = {".exe", ".com", ".bat", ".cmd", ".msi", ".msp", ".scr", ".pif", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh", ".ps1", ".hta", ".cpl", ".jar", ".reg", ".lnk", ".dll"}

    Private Shared Function IsRiskyFile(name As String) As Boolean
        Dim ext As String = Path.GetExtension(name).ToLowerInvariant()
        Return Array.IndexOf(RiskyExt, ext) >= 0
    End Function

    ''' <summary>
    ''' 500 gives "500 B", 1536 gives "1.5 KB", and 1,048,576 gives "1.0 MB".
    ''' </summary>
    Public Shared Function FormatSize(n As Long) As String
        If n < 1024 Then Return n & " B"
        If n < 1048576 Then Return (n / 1024.0).ToString("0.#") & " KB"
        Return (n / 1024.0 / 1024.0).ToString("0.0") & " MB"
    End Function

    Private Shared Function NewId() As String
        ' Eight hex characters from a new GUID; ids only need to tell apart transfers between the
        ' same two PCs.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function ToHex(b As Byte()) As String
        ' Lowercase hex, two characters per byte; a SHA-256 hash gives 64 characters.
        Dim sb As New StringBuilder(b.Length * 2)
        For Each x In b : sb.Append(x.ToString("x2")) : Next
        Return sb.ToString()
    End Function

    Private Shared Sub TryDelete(p As String)
        Try
            If p IsNot Nothing AndAlso File.Exists(p) Then File.Delete(p)
        Catch
        End Try
    End Sub

    '파일 전송의 멈춤 원인 추적용 기록 — 프로그램 경로에 쓰지 않고 임시(temp) 폴더에 둬
    '파일 설치 폴더를 지저분하게 하지 않고도 어떤 PC든 로그를 본다.
    Public Shared Sub Log(text As String)
        Try
            Dim logPath As String = Path.Combine(Path.GetTempPath(), "LanvibexCS_filetransfer.log")
            Dim fi As New FileInfo(logPath)
            ' When the log passes 1 MB it is deleted and started again, so it never grows without
            ' limit.
            If fi.Exists AndAlso fi.Length > 1024 * 1024 Then fi.Delete()
            File.AppendAllText(logPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & Path.GetFileNameWithoutExtension(Application.ExecutablePath) & "] " & text & vbCrLf, Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses the fast channel when it is open and the plain line otherwise. Send errors are
    ''' swallowed; a lost line then shows up only as a timeout.
    ''' </summary>
    Private Sub SafeSend(text As String)
        Try
            If mChannel IsNot Nothing AndAlso mChannel.IsOpen Then
                mChannel.SendText(text)
            Else
                mSend(text)
            End If
        Catch
        End Try
    End Sub

    '진행 알림 — Notice 이벤트로 본체에 넘긴다.
    Private Sub RaiseNotice(text As String)
        Try : RaiseEvent Notice(text) : Catch : End Try
    End Sub

    '창 소유 판정: 주어진 UiOwner(메인 창 또는 탭의 창)가 살아 있으면
    '그것을, 아니면 mInvoker에서 찾는다.
    Private Function GetOwnerForm() As Form
        ' A hidden or minimized window is skipped, so dialogs and progress windows never attach to
        ' something the user cannot see.
        If UiOwner IsNot Nothing AndAlso Not UiOwner.IsDisposed AndAlso UiOwner.Visible AndAlso UiOwner.WindowState <> FormWindowState.Minimized Then Return UiOwner
        Dim f As Form = If(mInvoker IsNot Nothing, mInvoker.FindForm(), Nothing)
        If f IsNot Nothing AndAlso f.Visible AndAlso f.WindowState <> FormWindowState.Minimized Then Return f
        Return Nothing
    End Function

    ''' <summary>
    ''' With an owner, the window is centred over it by hand. Without one, it is centred on the
    ''' screen and kept on top.
    ''' </summary>
    Private Sub ShowUi(ui As TransferProgressForm)
        Try
            Dim owner As Form = GetOwnerForm()

            If owner IsNot Nothing Then
                ui.StartPosition = FormStartPosition.Manual
                ui.Location = New Point(owner.Left + (owner.Width - ui.Width) \ 2, owner.Top + (owner.Height - ui.Height) \ 2)
                ui.Show(owner)
            Else
                ui.StartPosition = FormStartPosition.CenterScreen
                ui.TopMost = True
                ui.Show()
            End If
        Catch
        End Try
    End Sub

    '배경 스레드에서 온 일을 UI 스레드로 넘긴다
    Private Sub PostToUi(a As Action)
        Try
            ' Before the invoker has a window handle, BeginInvoke cannot be used, so the action
            ' runs at once on the caller's thread.
            If mInvoker IsNot Nothing AndAlso mInvoker.IsHandleCreated Then
                mInvoker.BeginInvoke(a)
            Else
                a()
            End If
        Catch
        End Try
    End Sub

    Private Sub Warn(text As String)
        ' Line breaks are flattened into spaces so the warning fits one notice line.
        RaiseNotice("📎 " & text.Replace(vbCrLf, " "))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CancelAll("창을 닫아 멈췄습니다.")
        ' Cancels transfers first, then closes the channel; finally the timer is released.
        Channel = Nothing          '통로도 닫는다.이후 ChannelClosed는 일어나지 않는다
        mTimer.Dispose()
    End Sub

#Region "내부 상태"

    ''' <summary>
    ''' One send's state. NextSeq is the next chunk to read; AckedCount is the highest acknowledged
    ''' seq plus one; their difference is the number of chunks in flight.
    ''' </summary>
    Private Class OutgoingFile
        Public Id As String
        Public FullPath As String
        Public Name As String
        Public Size As Long
        Public Hasher As IncrementalHash
        Public Stream As FileStream
        Public TotalChunks As Long
        Public NextSeq As Long
        Public AckedCount As Long
        Public IsImage As Boolean        '그림 전송
        Public Accepted As Boolean
        Public EndSent As Boolean
        Public LastProgress As DateTime = Now
        Public Ui As TransferProgressForm
    End Class

    ''' <summary>
    ''' One receive's state. ExpectSeq is the only chunk number accepted next; Received counts the
    ''' bytes written, which OnEnd compares with Size.
    ''' </summary>
    Private Class IncomingFile
        Public Id As String
        Public Name As String            '원래 이름 (사용자에게 보이는 이름)
        Public Size As Long
        Public FinalPath As String
        Public TempPath As String
        Public Stream As FileStream
        Public Hasher As IncrementalHash
        Public IsImage As Boolean        '그림 수신(진행 창 없이 조용히 받아 채팅창에 붙임)
        Public ExpectSeq As Long
        Public Received As Long
        Public LastProgress As DateTime = Now
        Public Ui As TransferProgressForm
    End Class

#End Region

End Class
