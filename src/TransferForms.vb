' The small windows of FileTransfer: TransferProgressForm shows one file going out or coming in
' (status, progress, cancel, and the result with an open button for a received file),
' FileSendConfirmForm asks before several or large files go and offers to zip them into one,
' and IncomingOfferForm is the card that asks whether to take an incoming offer.
Imports System.IO

''' <summary>
''' 파일 하나의 보내기/받기 진행 창. [취소]는 CancelRequested 로 알리고, 끝나면 [닫기]가 된다.
''' </summary>
Public Class TransferProgressForm
    Inherits Form

    Public Event CancelRequested()

    Private ReadOnly mSize As Long
    Private ReadOnly lblName As New Label() With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(336, 20)}
    Private ReadOnly lblStatus As New Label() With {.AutoSize = False, .Location = New Point(12, 36), .Size = New Size(336, 36)}
    Private ReadOnly pbProgress As New ProgressBar() With {.Location = New Point(12, 76), .Size = New Size(336, 18), .Maximum = 1000}
    Private ReadOnly cmdOpen As New Button() With {.Text = "열기", .Location = New Point(182, 104), .Size = New Size(80, 28), .Visible = False}
    Private ReadOnly cmdCancel As New Button() With {.Text = "취소", .Location = New Point(268, 104), .Size = New Size(80, 28)}
    Private mFinished As Boolean
    Private mPath As String

    Public Sub New(isOutgoing As Boolean, name As String, size As Long)
        mSize = size
        SmallDialog.SetUp(Me, If(isOutgoing, "파일 보내기", "파일 받기"), New Size(360, 144))
        lblName.Text = name & " (" & Format(size / 1024.0, "#,##0.#") & " KB)"
        Controls.AddRange(New Control() {lblName, lblStatus, pbProgress, cmdOpen, cmdCancel})
        AddHandler cmdCancel.Click, Sub() If mFinished Then Close() Else RaiseEvent CancelRequested()
        AddHandler cmdOpen.Click, Sub()
                                      Try : Process.Start(Path.GetDirectoryName(mPath)) : Catch : End Try
                                  End Sub
    End Sub

    Public Sub SetStatus(text As String)
        lblStatus.Text = text
    End Sub

    Public Sub SetProgress(done As Long)
        pbProgress.Value = If(mSize <= 0, pbProgress.Maximum, CInt(Math.Min(1000, done * 1000 \ mSize)))
    End Sub

    Public Sub Finish(ok As Boolean, text As String, path As String)
        mFinished = True
        lblStatus.Text = text
        If ok Then pbProgress.Value = pbProgress.Maximum
        cmdCancel.Text = "닫기"
        mPath = path
        cmdOpen.Visible = Not String.IsNullOrEmpty(path)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Closing the window by hand while the file still moves is a cancel.
        If Not mFinished AndAlso e.CloseReason = CloseReason.UserClosing Then RaiseEvent CancelRequested()
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' 여러 파일(또는 큰 파일 하나)을 보내기 전에 묻는 창. 압축해 하나로 보낼지 고른다.
''' </summary>
Public Class FileSendConfirmForm
    Inherits Form

    Private ReadOnly chkZip As New CheckBox() With {.Text = "압축해 하나로 묶어 보내기", .Location = New Point(12, 60), .AutoSize = True}

    Public ReadOnly Property ZipSelected As Boolean
        Get
            Return chkZip.Checked
        End Get
    End Property

    Public Sub New(files As List(Of String), folderCount As Integer)
        SmallDialog.SetUp(Me, "파일 보내기", New Size(360, 132))
        Dim total = files.Sum(Function(f)
                                  Try
                                      Return New FileInfo(f).Length
                                  Catch
                                      Return 0L
                                  End Try
                              End Function)
        Dim info As New Label() With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(336, 44),
            .Text = String.Format("파일 {0}개 ({1:#,##0.#} MB)를 보냅니다.", files.Count, total / 1048576.0) &
                    If(folderCount > 0, vbCrLf & "폴더 " & folderCount & "개는 보낼 수 없어 뺐습니다.", "")}
        chkZip.Checked = files.Count >= 2
        Dim ok As New Button() With {.Text = "보내기", .DialogResult = DialogResult.OK, .Location = New Point(182, 94), .Size = New Size(80, 28)}
        Dim cancel As New Button() With {.Text = "취소", .DialogResult = DialogResult.Cancel, .Location = New Point(268, 94), .Size = New Size(80, 28)}
        Controls.AddRange(New Control() {info, chkZip, ok, cancel})
        AcceptButton = ok
        CancelButton = cancel
    End Sub
End Class

''' <summary>
''' 받기 제안 카드. 제안이 정리되면(취소, 시간 초과, 결정) 조용히 닫힌다.
''' </summary>
Public Class IncomingOfferForm
    Inherits Form

    Public Sub New(peerLabel As String, name As String, size As Long)
        SmallDialog.SetUp(Me, "파일 받기", New Size(360, 110))
        Dim info As New Label() With {.AutoSize = False, .Location = New Point(12, 12), .Size = New Size(336, 52),
            .Text = String.Format("{0}이(가) 파일을 보내려 합니다.{1}{2} ({3})", peerLabel, vbCrLf, name, FileTransfer.FormatSize(size))}
        Dim accept As New Button() With {.Text = "받기", .DialogResult = DialogResult.OK, .Location = New Point(182, 72), .Size = New Size(80, 28)}
        Dim reject As New Button() With {.Text = "거절", .DialogResult = DialogResult.Cancel, .Location = New Point(268, 72), .Size = New Size(80, 28)}
        Controls.AddRange(New Control() {info, accept, reject})
        AcceptButton = accept
        CancelButton = reject
    End Sub

    Public Sub CloseQuietly()
        If Not IsDisposed Then Close()
    End Sub
End Class

' The fixed frame that these small windows and CoWatchPicker share: no resizing, no minimize or
' maximize, centred over the owner when shown as a dialog.
Friend Module SmallDialog
    Friend Sub SetUp(f As Form, title As String, clientSize As Size)
        f.Text = title
        f.FormBorderStyle = FormBorderStyle.FixedDialog
        f.MaximizeBox = False
        f.MinimizeBox = False
        f.StartPosition = FormStartPosition.CenterParent
        f.ClientSize = clientSize
    End Sub
End Module
