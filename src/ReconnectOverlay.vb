' Shows a semi-opaque, topmost, click-through panel centred on the primary screen while the
' session reconnects after the reboot, with animated dots and a countdown to the given deadline.
' From OnShown, a half-second timer calls the isDone callback, and when it returns True the
' overlay stops its timer and closes itself. The deadline only drives the countdown text: the
' overlay stays up past it until the callback reports completion.
Imports System.Drawing
Imports System.Windows.Forms
Public Class ReconnectOverlay

    Private ReadOnly mTimer As New Timer() With {.Interval = 500}
    ''' <summary>
    ''' Polled on the UI thread every tick; an exception from it counts as not done, and the
    ''' animation carries on.
    ''' </summary>
    Private ReadOnly mDone As Func(Of Boolean)
    Private ReadOnly mUntil As DateTime
    ''' <summary>
    ''' Cycles 0 to 3, which gives one to four trailing dots.
    ''' </summary>
    Private mDots As Integer
    Private Shared sBig, sMid, sSmall As Font

    Public Sub New(isDone As Func(Of Boolean), until As DateTime)
        mDone = isDone
        mUntil = until
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        StartPosition = FormStartPosition.Manual
        BackColor = Color.FromArgb(30, 41, 59)
        Opacity = 0.93
        DoubleBuffered = True

        If sBig Is Nothing Then
            Try
                sBig = New Font("맑은 고딕", 26.0F, FontStyle.Bold)
                sMid = New Font("맑은 고딕", 15.0F, FontStyle.Bold)
                sSmall = New Font("맑은 고딕", 11.0F)
            Catch ex As Exception
                sBig = SystemFonts.DefaultFont
                sMid = sBig
                sSmall = sBig
            End Try
        End If

        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Up to 780 wide, but 40 narrower than the working area on smaller screens, and centred in
        ' that area.
        Size = New Size(Math.Min(780, area.Width - 40), 200)
        [Location] = New Point(area.X + (area.Width - Me.Width) \ 2, area.Y + (area.Height - Me.Height) \ 2)

        AddHandler mTimer.Tick, AddressOf OnTick
    End Sub

    ' 클릭/포커스를 가로채지 않고 모든 화면 위에 — 재연결 자동화에 방해되지 않으며,
    ' 투명 클릭을 통과(WS_EX_TRANSPARENT)시켜 부팅 후 로그인 화면 클릭을 가리지 않는다.
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            Const WS_EX_TRANSPARENT As Integer = &H20
            Const WS_EX_TOOLWINDOW As Integer = &H80
            Const WS_EX_NOACTIVATE As Integer = &H8000000
            cp.ExStyle = cp.ExStyle Or WS_EX_TOOLWINDOW Or WS_EX_TRANSPARENT Or WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        mTimer.Start()
    End Sub

    Private Sub OnTick(sender As Object, e As EventArgs)
        Try
            ' Closing happens only here, so a callback that never returns True leaves the overlay
            ' showing.
            If mDone.Invoke() Then
                mTimer.Stop()
                Close()
                Return
            End If
        Catch ex As Exception
        End Try
        mDots = (mDots + 1) Mod 4
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Using p As New Pen(Color.FromArgb(37, 99, 235), 3.0F)
            g.DrawRectangle(p, 1, 1, Me.Width - 3, Me.Height - 3)
        End Using
        Dim center As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter
        TextRenderer.DrawText(g, "엔택스CS 원격지원 다시 연결 중입니다" & New String("."c, mDots + 1), sBig,
                              New Rectangle(10, 18, Me.Width - 20, 70), Color.White, center)
        Dim remain As TimeSpan = mUntil - Date.Now
        If remain < TimeSpan.Zero Then remain = TimeSpan.Zero
        ' Minutes and seconds are not padded, so 65 seconds left reads 1분 5초; past the deadline
        ' the text stays at zero.
        TextRenderer.DrawText(g, CInt(Math.Floor(remain.TotalMinutes)) & "분 " & remain.Seconds & "초 남음.. " & _
                              "(시간 경과 시 수동으로 요청해 주세요)", sMid,
                              New Rectangle(10, 92, Me.Width - 20, 40), Color.FromArgb(251, 191, 36), center)
        TextRenderer.DrawText(g, "재부팅 전에 지원하던 상담원에게 자동으로 연결합니다. 잠시만 기다려 주십시오.", sSmall,
                              New Rectangle(10, 142, Me.Width - 20, 36), Color.FromArgb(203, 213, 225), center)
    End Sub

End Class
