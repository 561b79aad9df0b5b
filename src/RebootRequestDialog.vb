' Shows a borderless, topmost, rounded dialog asking the customer to approve a reboot, with a live
' countdown to the deadline passed to the constructor. Restart closes with OK and Cancel with
' Cancel, and Enter and Esc map to them through AcceptButton and CancelButton. From OnShown a
' half-second timer checks the deadline and repaints only the countdown. Once the deadline passes,
' it sets TimedOut and closes with Cancel.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
''' <summary>
''' 상담원이 클라이언트 컴퓨터 재부팅을 요청했을 때 띄우는 승인 창.
'''  - [지금 재시작]은 OK, [취소]는 Cancel 로 닫힌다.
'''  - 테두리 없는 창이며 끌어서 옮길 수 있다.
'''  - [mUntil]까지 닫히지 않으면 TimedOut=True 로 닫힌다.
''' </summary>
Public Class RebootRequestDialog

    ''' <summary>
    ''' Compared with Date.Now, so it must be given in local time for the countdown to be right.
    ''' </summary>
    Private ReadOnly mUntil As DateTime
    Private ReadOnly mTimer As New Timer() With {.Interval = 500}
    ''' <summary>
    ''' Created by the first dialog and reused by every later one; if any of them fails to create,
    ''' all four fall back to the default system font.
    ''' </summary>
    Private Shared sTitle, sBody, sRemain, sBtn As Font

    <DllImport("user32.dll")> Private Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")> Private Shared Function [SendMessage](hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function

    Public Property TimedOut As Boolean

    Public Sub New(until As DateTime)
        mUntil = until
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = True
        TopMost = True
        Text = "상담원이 컴퓨터 재부팅을 요청하였습니다"
        BackColor = Color.Black
        DoubleBuffered = True
        KeyPreview = True
        Cursor = Cursors.SizeAll

        If sTitle Is Nothing Then
            Try
                sTitle = New Font("맑은 고딕", 17.0F, FontStyle.Bold)
                sBody = New Font("맑은 고딕", 10.5F)
                sRemain = New Font("맑은 고딕", 26.0F, FontStyle.Bold)
                sBtn = New Font("맑은 고딕", 11.0F, FontStyle.Bold)
            Catch ex As Exception
                sTitle = SystemFonts.DefaultFont
                sBody = sTitle
                sRemain = sTitle
                sBtn = sTitle
            End Try
        End If

        ClientSize = New Size(640, 330)

        With btnRestart
            .Text = "지금 재시작"
            .Font = sBtn
            .Size = New Size(180, 46)
            ' The buttons sit on either side of the centre with a 12-pixel gap: at 640 wide,
            ' Restart spans x 134 to 314 and Cancel starts at 326, both at y 260.
            .Location = New Point(ClientSize.Width \ 2 - .Width - 6, ClientSize.Height - 70)
            .FlatStyle = FlatStyle.Flat
            .BackColor = Color.FromArgb(37, 99, 235)
            .ForeColor = Color.White
            .Cursor = Cursors.Hand
            .FlatAppearance.BorderSize = 0
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(29, 78, 216)
            .FlatAppearance.MouseDownBackColor = Color.FromArgb(30, 64, 175)
            .DialogResult = DialogResult.OK
        End With

        With btnCancel
            .Text = "취소"
            .Font = sBtn
            .Size = New Size(140, 46)
            .Location = New Point(ClientSize.Width \ 2 + 6, ClientSize.Height - 70)
            .FlatStyle = FlatStyle.Flat
            .BackColor = Color.FromArgb(51, 65, 85)
            .ForeColor = Color.FromArgb(226, 232, 240)
            .Cursor = Cursors.Hand
            .FlatAppearance.BorderColor = Color.FromArgb(71, 85, 105)
            .FlatAppearance.MouseOverBackColor = Color.FromArgb(71, 85, 105)
            .FlatAppearance.MouseDownBackColor = Color.FromArgb(30, 41, 59)
            .DialogResult = DialogResult.Cancel
        End With

        Controls.Add(btnRestart)
        Controls.Add(btnCancel)
        AcceptButton = btnRestart
        CancelButton = btnCancel

        ' With ShowDialog, the buttons' DialogResult already closes the form; these Close calls
        ' also cover a dialog shown with Show.
        AddHandler btnCancel.Click, Sub() Close()
        AddHandler btnRestart.Click, Sub() Close()
        AddHandler mTimer.Tick, AddressOf OnTick

        ' Clips the window to rounded corners; OnPaint draws its border along a slightly smaller
        ' path inside this region.
        Using path As GraphicsPath = RoundPath(New RectangleF(0, 0, ClientSize.Width, ClientSize.Height), 18.0F)
            Region = New Region(path)
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' A left press on the dialog's background starts moving the window, as the body text
        ' promises; presses on the buttons go to the buttons instead.
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            [SendMessage](Handle, &HA1, CType(2, IntPtr), IntPtr.Zero)
        End If
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' The deadline check begins only once the dialog is shown; focus on Restart makes Enter
        ' confirm.
        mTimer.Start()
        Activate()
        btnRestart.Focus()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        If Date.Now >= mUntil Then
            mTimer.Stop()
            TimedOut = True
            ' A timeout reports Cancel, the same result as the Cancel button, so callers read
            ' TimedOut to tell the two apart.
            DialogResult = DialogResult.Cancel
            Close()
            Return
        End If
        ' Repaints only the band from y 182 to 242, which holds the countdown drawn at y 184 to
        ' 240.
        Invalidate(New Rectangle(0, 182, ClientSize.Width, 60))
    End Sub

    Private Shared Function RoundPath(r As RectangleF, radius As Single) As GraphicsPath
        Dim d As Single = radius * 2
        Dim path As New GraphicsPath()
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path As GraphicsPath = RoundPath(New RectangleF(1, 1, ClientSize.Width - 3, ClientSize.Height - 3), 17.0F)
            Using bg As New SolidBrush(Color.FromArgb(30, 41, 59))
                g.FillPath(bg, path)
            End Using
            Using bd As New Pen(Color.FromArgb(245, 158, 11), 2.0F)
                g.DrawPath(bd, path)
            End Using
        End Using

        Dim w As Integer = ClientSize.Width
        Dim center As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
        TextRenderer.DrawText(g, "상담원이 컴퓨터 재부팅을 요청하였습니다.", sTitle, New Rectangle(16, 22, w - 32, 40), Color.FromArgb(241, 245, 249), center)
        Dim body As Color = Color.FromArgb(203, 213, 225)
        TextRenderer.DrawText(g, "재부팅(컴퓨터 재시작) 후 로그온까지 되면 상담원에게 자동 연결됩니다.", sBody, New Rectangle(16, 76, w - 32, 26), body, center)
        TextRenderer.DrawText(g, "저장되지 않은 문서가 있다면 지금 저장 후 [지금 재시작] 단추를 눌러 주세요.", sBody, New Rectangle(16, 104, w - 32, 26), body, center)
        TextRenderer.DrawText(g, "지금부터 아래 시간 안에 부팅이 완료되어야 자동 연결됩니다. (이 창은 끌어서 옮길 수 있습니다)", sBody, New Rectangle(16, 140, w - 32, 26), Color.FromArgb(148, 163, 184), center)
        ' Clamped at zero so a late repaint never shows a negative time. With 125.7 seconds left
        ' it shows 2:05: whole minutes, then the seconds part padded to two digits.
        Dim remain As TimeSpan = mUntil - Date.Now
        If remain < TimeSpan.Zero Then remain = TimeSpan.Zero
        TextRenderer.DrawText(g, "남은 시간 " & CInt(Math.Floor(remain.TotalMinutes)) & ":" & remain.Seconds.ToString("00"), sRemain, New Rectangle(16, 184, w - 32, 56), Color.FromArgb(251, 191, 36), center)
    End Sub

End Class
