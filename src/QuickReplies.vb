' Keeps the chat's stock replies in a per-user UTF-8 text file, one reply per line, and offers
' them through a popup menu and an edit dialog. Load feeds both the menu and the dialog, and Save
' writes what the dialog returns. The menu rereads the file every time it opens, so edits show up
' at the next opening. A missing or unreadable file yields the built-in replies, and nothing is
' written until the dialog is confirmed.
Imports System.IO

''' <summary>
''' 자주 쓰는 답변 — 채팅 입력창 옆 ⚡ 버튼에서 고르는 짧은 문구.
''' 한 줄이 답변 하나이며, 누르면 그대로 전송됩니다. (앞뒤 공백은 파일 편의상 정리합니다.)
''' 저장 위치: %APPDATA%\LanvibexCS\자주쓰는답변.txt (UTF-8, 한 줄에 하나).
''' </summary>
Public NotInheritable Class QuickReplies

    ''' <summary>
    ''' Built-in replies: Load returns them when no file can be read, and the reset button puts them
    ''' back in the edit box. They reach disk only if the dialog is then saved.
    ''' </summary>
    Private Shared ReadOnly Defaults() As String = {
        "안녕하세요. 무엇을 도와드릴까요?",
        "잠시만 기다려 주세요. 확인해 보겠습니다.",
        "지금부터 화면을 보면서 진행하겠습니다. 잠시 마우스를 움직이지 말아 주세요.",
        "문제가 해결되었습니다. 다시 한번 확인해 보시겠어요?",
        "프로그램을 업데이트한 뒤 다시 실행해 주세요.",
        "컴퓨터를 재부팅한 뒤 다시 요청해 주세요.",
        "더 궁금하신 점이 있으면 말씀해 주세요.",
        "이용해 주셔서 감사합니다. 좋은 하루 보내세요."}

    Private Shared Function FilePath() As String
        Return Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LanvibexCS"), "자주쓰는답변.txt")
    End Function

    ''' <summary>파일에서 읽음. 파일이 없거나 읽지 못하면 기본 문구를 반환.</summary>
    Public Shared Function Load() As List(Of String)
        Dim list As New List(Of String)()
        Try
            Dim p As String = FilePath()
            ' An existing file is used as it is, even if every line is blank, so a file saved from
            ' an empty list loads as an empty list rather than the defaults. A read error skips
            ' this return and falls through to the defaults.
            If File.Exists(p) Then
                For Each line As String In File.ReadAllLines(p, System.Text.Encoding.UTF8)
                    ' Lines are trimmed and blank ones dropped, matching what Save writes, so a
                    ' load-then-save round trip leaves the file unchanged.
                    If line.Trim().Length > 0 Then list.Add(line.Trim())
                Next
                Return list
            End If
        Catch
        End Try
        list.AddRange(Defaults)
        Return list
    End Function

    Public Shared Sub Save(list As IEnumerable(Of String))
        Try
            Dim p As String = FilePath()
            Directory.CreateDirectory(Path.GetDirectoryName(p))
            Dim clean As New List(Of String)()
            For Each s As String In list
                If s IsNot Nothing AndAlso s.Trim().Length > 0 Then clean.Add(s.Trim())
            Next
            ' Written with a byte-order mark, which the UTF-8 read in Load skips.
            File.WriteAllLines(p, clean, New System.Text.UTF8Encoding(True))
        Catch ex As Exception
            ' Failures are shown in a message box and not rethrown, so EditDialog returns normally
            ' after a failed save.
            MsgBox("자주 쓰는 답변을 저장하지 못했습니다." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>고르는 팝업 메뉴. 맨 아래에 "편집..." 항목.</summary>
    Public Shared Sub ShowMenu(anchor As Control, send As Action(Of String))
        ShowMenuAt(anchor, New Point(0, anchor.Height), send)
    End Sub

    ''' <summary>특정 스플릿/버튼 항목 아래에 메뉴를 띄웁니다.</summary>
    Public Shared Sub ShowMenu(item As ToolStripItem, send As Action(Of String))
        If item Is Nothing OrElse item.Owner Is Nothing Then Return
        ' Item bounds are relative to the owning strip, so the strip is the anchor and the menu
        ' opens right under the item.
        ShowMenuAt(item.Owner, New Point(item.Bounds.Left, item.Bounds.Bottom), send)
    End Sub

    Private Shared Sub ShowMenuAt(anchor As Control, pt As Point, send As Action(Of String))
        Dim dd As New ContextMenuStrip() With {.ShowImageMargin = False, .Font = ChatView.PillFont(9.5F, False)}
        For Each s As String In Load()
            ' Only the menu text is shortened: a 50-character reply shows its first 45 characters
            ' plus an ellipsis, while the tooltip and the text sent stay whole.
            Dim shown As String = If(s.Length > 46, s.Substring(0, 45) & "…", s)
            ' Ampersands are doubled so the menu shows them literally instead of treating them as
            ' mnemonic markers.
            Dim item As New ToolStripMenuItem(shown.Replace("&", "&&")) With {.ToolTipText = s}
            AddHandler item.Click, Sub() send(s)
            dd.Items.Add(item)
        Next
        dd.Items.Add(New ToolStripSeparator())
        Dim edit As New ToolStripMenuItem("자주 쓰는 답변 편집...") With {.ForeColor = Color.FromArgb(37, 99, 235)}
        AddHandler edit.Click, Sub() EditDialog(anchor.FindForm())
        dd.Items.Add(edit)
        ' 가끔 닫힌 뒤에도 메뉴 창이 화면에 남는 현상을 막기 위해, 메뉴 객체를 단단히 해제합니다.
        AddHandler dd.Closed, Sub() anchor.BeginInvoke(New Action(Sub() dd.Dispose()))
        ChatView.StyleMenu(dd)
        dd.Show(anchor, pt)
    End Sub

    ''' <summary>편집 창 — 한 줄에 답변 하나. OK 하면 파일에 저장. 메뉴를 열 때마다
    ''' 다시 읽으므로 이미 열린 채팅창에도 바로 반영됩니다.</summary>
    Public Shared Sub EditDialog(owner As Form)
        Using f As New Form() With {
            .Text = "자주 쓰는 답변 편집", .StartPosition = FormStartPosition.CenterParent,
            .ShowInTaskbar = False, .MinimizeBox = False, .MaximizeBox = False,
            .ClientSize = New Size(560, 380), .MinimumSize = New Size(420, 300),
            .Font = ChatView.PillFont(9.5F, False), .AutoScaleMode = AutoScaleMode.None,
            .BackColor = Color.FromArgb(244, 246, 249)}
            Dim hint As New Label() With {.Dock = DockStyle.Top, .Height = 30,
                .Padding = New Padding(10, 8, 10, 0),
                .Text = "한 줄에 답변 하나씩 적으세요. 위에서부터 차례로 목록에 나옵니다."}
            Dim box As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical,
                .Dock = DockStyle.Fill, .AcceptsReturn = True, .WordWrap = False,
                .Text = String.Join(Environment.NewLine, Load())}
            Dim pad As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(10, 2, 10, 4)}
            pad.Controls.Add(box)
            Dim bar As New Panel() With {.Dock = DockStyle.Bottom, .Height = 48}
            Dim ok As New Button() With {.Text = "저장", .Size = New Size(90, 30),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .DialogResult = DialogResult.OK}
            Dim cancel As New Button() With {.Text = "취소", .Size = New Size(80, 30),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
            Dim reset As New Button() With {.Text = "기본 문구로", .Size = New Size(100, 30),
                .Location = New Point(10, 9)}
            AddHandler reset.Click, Sub() box.Text = String.Join(Environment.NewLine, Defaults)
            ' Button positions come from the 560-pixel client width (cancel at x 470, save at
            ' 372), and the right anchor keeps them at the right edge when the dialog is resized.
            cancel.Location = New Point(f.ClientSize.Width - 10 - cancel.Width, 9)
            ok.Location = New Point(cancel.Left - 8 - ok.Width, 9)
            bar.Controls.AddRange(New Control() {reset, ok, cancel})
            ' The fill panel is added before the top and bottom docked controls, so it is laid out
            ' last and takes only the space they leave.
            f.Controls.Add(pad)
            f.Controls.Add(bar)
            f.Controls.Add(hint)
            f.AcceptButton = Nothing          ' 엔터 = 줄바꿈
            f.CancelButton = cancel
            If (If(owner Is Nothing, f.ShowDialog(), f.ShowDialog(owner))) = DialogResult.OK Then
                ' Save trims the box lines and drops blank ones; cancelling or closing the window
                ' writes nothing.
                Save(box.Lines)
            End If
        End Using
    End Sub
End Class
