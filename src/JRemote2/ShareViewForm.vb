' Shows the other party's screen in a maximized window and a separate always-on-top notice on the
' sharing side. ShareViewForm puts a ShareView inside a scroll panel, under a red bar of toggle
' buttons. The buttons call SetActual or SelectMonitor, which change the shared flags, lay the
' view out again in ApplyViewMode and repaint or rebuild the bar in BuildTools. The surface's
' Changed and MonitorsChanged events post the same work through BeginInvoke, and a 15 ms timer
' scrolls the panel when the pointer nears an edge. ShareOverlay is sized and placed by ShowAt,
' then paints outlined text on a colour-keyed background.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace JRemote2
''' <summary>
''' 상대방 화면 보기 창 — 채팅방과 완전히 별개의 창(상대방 머신의 화면 그대로).
''' 사용자가 창을 자유롭게 리사이즈/최대화한다. 듀얼 모니터면 상단 바에 모니터별
''' 버튼이 나와 한 모니터만 골라 보거나 전체로 보기로 전환한다.
''' 모니터 구성이 바뀌면 도구가 실시간 갱신된다.
'''
''' 기본은 화면을 창에 맞춰 보여 주고, "실제 크기" 모드는 화면을 원본 해상도로
''' 두고 창보다 크면 스크롤한다. 실제 크기 모드에서 마우스가 가장자리에 닿으면
''' 자동으로 스크롤한다(깊이가 깊을수록 빨라진다).
''' 사용자가 창을 직접 닫으면 UserClosed 로 알린다.
''' </summary>
Friend Class ShareViewForm
    Inherits Form
    ''' <summary>
    ''' The ShareView child, created in the constructor; fit mode docks it to fill the panel, and
    ''' actual-size mode sizes it to the remote resolution.
    ''' </summary>
    Public ReadOnly View As ShareView

    ''' <summary>사용자가 창을 직접 닫았음을 알린다(조작 모드 해제용).</summary>
    Public UserClosed As Action

    ''' <summary>
    ''' Supplies the frame buffer, its lock, the monitor list and the selected monitor; both events
    ''' are detached again in OnFormClosed.
    ''' </summary>
    Private ReadOnly mSurface As ShareSurface
    ''' <summary>
    ''' The same delegate is handed to View; SelectMonitor uses it to send a command byte plus
    ''' payload.
    ''' </summary>
    Private ReadOnly mSend As Action(Of Byte, Byte())

    Private ReadOnly pnlTop As Panel
    Private ReadOnly lblInfo As Label
    Private ReadOnly pnlTools As FlowLayoutPanel
    Private ReadOnly pnlScroll As Panel
    Private ReadOnly mTip As New ToolTip With {.InitialDelay = 300, .ReshowDelay = 100, .AutoPopDelay = 8000}

    Private mControl As Boolean
    ' 실제 크기 보기(원본 해상도 + 스크롤) — 기본은 화면 비율 맞춤
    Private mActual As Boolean
    Private mMonitors As New List(Of MonitorInfo)
    ''' <summary>
    ''' -1 means all monitors; any other value is compared with MonitorInfo.Index in the button
    ''' predicates.
    ''' </summary>
    Private mSelected As Integer = -1
    ''' <summary>
    ''' Set only by CloseByCode, and read in OnFormClosed so that UserClosed is raised only for
    ''' closes the user starts.
    ''' </summary>
    Private mClosingByCode As Boolean

    ''' <summary>
    ''' Runs for the whole life of the form; each tick returns at once unless actual-size mode is
    ''' on.
    ''' </summary>
    Private WithEvents tmrEdge As New Timer With {.Interval = 15}
    ''' <summary>
    ''' Width in pixels of the band along each side of the scroll area that triggers auto-scroll.
    ''' </summary>
    Private Const EdgeZone As Integer = 60
    ''' <summary>
    ''' Largest scroll step in pixels per tick, reached when the pointer sits on the outermost pixel
    ''' of the band.
    ''' </summary>
    Private Const EdgeMaxStep As Integer = 36
    ' 도구 바 모니터 구성 캐시 — 바뀔 때만 버튼을 다시 만든다(주기적 재표시 시 깜빡임 방지)
    Private mToolKey As String = Nothing

    ' 상단 안내/도구 바 색
    Private Shared ReadOnly BarRed As Color = Color.FromArgb(205, 30, 30)
    ' 상대 화면 가장자리에 두르는 빨간 프레임의 두께
    Private Const RedFrame As Integer = 10

    ''' <summary>
    ''' Any exception from this call is caught in OnHandleCreated, so a system without these
    ''' attributes simply keeps the default frame colours.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    Public Sub New(surface As ShareSurface, send As Action(Of Byte, Byte()), control As Boolean)
        mSurface = surface
        mSend = send

        Font = New Font("맑은 고딕", 9.0!)
        ' 토글 버튼의 글꼴을 미리 만들어 둔다 — 활성 버튼 전환 때 재할당을 피한다
        mToolFont = New Font("맑은 고딕", 9.0!)
        mToolFontBold = New Font("맑은 고딕", 9.0!, FontStyle.Bold)

        StartPosition = FormStartPosition.CenterScreen
        ' This is the restore size after the window leaves maximized: a 1920×1040 working area
        ' gives 1632×884.
        Dim wa = Screen.FromPoint(Cursor.Position).WorkingArea
        Size = New Size(CInt(wa.Width * 0.85), CInt(wa.Height * 0.85))
        ' 켜자마자 최대화 — 원하면 사용자가 작게 만들 수 있다
        WindowState = FormWindowState.Maximized
        KeyPreview = False

        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)

        ' 상대 화면 주위에 빨간 프레임을 그릴 여백
        Padding = New Padding(RedFrame)
        BackColor = Color.FromArgb(40, 40, 40)

        View = New ShareView(surface, send) With {.Dock = DockStyle.Fill}
        ' 실제 크기에서 창에 맞지 않는 부분을 스크롤해 본다
        pnlScroll = New NoJumpScrollPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.FromArgb(40, 40, 40)}
        pnlScroll.Controls.Add(View)

        pnlTop = New Panel With {.Dock = DockStyle.Top, .Height = 34, .BackColor = BarRed}
        pnlTools = New FlowLayoutPanel With {
            .Dock = DockStyle.Right, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .WrapContents = False, .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(0, 4, 4, 0), .BackColor = BarRed}
        lblInfo = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True, .BackColor = BarRed, .ForeColor = Color.White, .Font = New Font("맑은 고딕", 9.0!, FontStyle.Bold),
            .Padding = New Padding(8, 0, 0, 0)}
        pnlTop.Controls.Add(lblInfo)
        pnlTop.Controls.Add(pnlTools)
        ' 스크롤 패널을 먼저 Fill로 넣고 위에 도구 바를 둔다(버튼은 화면을 가리지 않음)
        Controls.Add(pnlScroll)
        ' pnlTop is added last, so WinForms docks it first and it takes the top 34 px; the Fill
        ' panel gets what remains.
        Controls.Add(pnlTop)

        ' Both handlers post their work with BeginInvoke rather than touching controls from the
        ' thread that raises the event.
        AddHandler mSurface.Changed, AddressOf Surface_Changed
        AddHandler mSurface.MonitorsChanged, AddressOf Surface_MonitorsChanged
        ' Snapshot taken before SetMode builds the toolbar; OnShown takes it again so that any
        ' change made before display is caught.
        mMonitors = mSurface.Monitors
        mSelected = mSurface.SelectedMonitor
        SetMode(control)
        ' 실제 크기 모드에서 마우스가 가장자리에 닿으면 자동으로 스크롤한다
        tmrEdge.Start()
    End Sub

    Private Sub tmrEdge_Tick(sender As Object, e As EventArgs) Handles tmrEdge.Tick
        Try
            ' 실제 크기 모드이고 창이 활성화되어 있고 버튼을 누르지 않았을 때만
            If Not mActual OrElse ActiveForm IsNot Me OrElse Control.MouseButtons <> 0 Then Return
            Dim cs = pnlScroll.ClientSize
            Dim p = pnlScroll.PointToClient(Cursor.Position)
            ' 포인터가 스크롤 영역 밖이면 스크롤하지 않는다
            If p.X < 0 OrElse p.Y < 0 OrElse p.X >= cs.Width OrElse p.Y >= cs.Height Then Return
            ' When both bands match on a client narrower than 120 px, the right or bottom test
            ' runs last and wins.
            Dim sx = 0, sy = 0
            ' 가장자리에 가까워질수록 빠르게 스크롤한다
            If p.X < EdgeZone Then sx = -EdgeStep(EdgeZone - p.X)
            ' Depth counts from 1 at the inner edge of the band: with width 1000 and p.X 980 the
            ' band starts at 940, depth is 41, and the step is 17 px.
            If p.X >= cs.Width - EdgeZone Then sx = EdgeStep(p.X - (cs.Width - EdgeZone) + 1)
            If p.Y < EdgeZone Then sy = -EdgeStep(EdgeZone - p.Y)
            If p.Y >= cs.Height - EdgeZone Then sy = EdgeStep(p.Y - (cs.Height - EdgeZone) + 1)
            If sx = 0 AndAlso sy = 0 Then Return
            ' AutoScrollPosition reads back as negative offsets but is set with positive ones,
            ' hence the negations here and below.
            Dim pos = pnlScroll.AutoScrollPosition
            ' The limits are how far View extends past the visible area; a View that already fits
            ' gives 0, so nothing scrolls.
            Dim maxX = Math.Max(0, View.Width - cs.Width)
            Dim maxY = Math.Max(0, View.Height - cs.Height)
            Dim nx = Math.Max(0, Math.Min(maxX, -pos.X + sx))
            Dim ny = Math.Max(0, Math.Min(maxY, -pos.Y + sy))
            ' At a limit the clamped target equals the current offset, so the position is not set
            ' again on every tick.
            If nx <> -pos.X OrElse ny <> -pos.Y Then
                pnlScroll.AutoScrollPosition = New Point(nx, ny)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>가장자리 깊이에 따른 이번 틱의 스크롤량 — 깊이의 제곱에 비례해
    ''' 얕으면 느리게(최소 1), 끝에서는 빠르게(36) 움직인다</summary>
    Private Shared Function EdgeStep(depth As Integer) As Integer
        ' VB's / is floating-point division, so depth 30 gives t = 0.5 and a step of CInt(36 ×
        ' 0.25) = 9; depth 1 gives about 0.01, which the Max raises to 1.
        Dim t = Math.Max(0.0R, Math.Min(1.0R, depth / EdgeZone))
        Return Math.Max(1, CInt(EdgeMaxStep * t * t)) ' 작지만 0은 되지 않는다
    End Function

    ''' <summary>
    ''' Updates the caption and info label and hands the flag to View; BuildTools only repaints the
    ''' buttons when the monitor layout is unchanged.
    ''' </summary>
    Public Sub SetMode(control As Boolean)
        mControl = control
        View.IsControl = control
        If control Then
            Text = "상대방 화면 보기 - 제어 모드"
            lblInfo.Text = "빨간 테두리 안은 상대방 컴퓨터 화면입니다. 마우스·키보드로 조작할 수 있습니다. 창을 닫으면 보기가 끝납니다."
        Else
            Text = "상대방 화면 보기 - 보기 모드"
            lblInfo.Text = "빨간 테두리 안은 상대방 컴퓨터 화면입니다. 화면만 볼 수 있습니다(조작 불가). 창을 닫으면 보기가 끝납니다."
        End If
        BuildTools()
    End Sub

    Private ReadOnly mToolFont As Font
    Private ReadOnly mToolFontBold As Font

    ''' <summary>상단 도구 줄에 들어가는 토글 버튼. 글꼴/색은 활성 여부로 결정되며, 클릭 후에는
    ''' 포커스를 상대 화면 뷰어로 되돌린다. Tag에 활성 여부 판정자를 보관해 도구 바를
    ''' 다시 만들지 않고 상태만 바꿀 수 있게 한다.</summary>
    Private Function MakeToolButton(text As String, isSelected As Func(Of Boolean), tip As String, onClick As Action) As Button
        ' Tag carries the isSelected predicate, so ApplyToolStyle can restyle the button later
        ' without rebuilding the bar.
        Dim b As New Button With {
            .Text = text, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .FlatStyle = FlatStyle.Flat, .Height = 26,
            .Margin = New Padding(3, 0, 0, 0), .Padding = New Padding(6, 0, 6, 0),
            .Cursor = Cursors.Hand, .TabStop = False, .UseVisualStyleBackColor = False,
            .Tag = isSelected}
        b.MinimumSize = New Size(0, 26)
        ApplyToolStyle(b)
        AddHandler b.Click, Sub(s, e)
                                ' 클릭 처리를 한 틱 뒤로 미룬다 — 창이 닫히는 중이면 건너뜀
                                Try
                                    ' If the window handle is already gone, BeginInvoke throws and
                                    ' the outer Catch drops the click.
                                    Me.BeginInvoke(CType(Sub()
                                                             Try
                                                                 onClick()
                                                                 View.Focus() ' 포커스를 상대 화면으로 되돌린다
                                                             Catch
                                                             End Try
                                                         End Sub, Action))
                                Catch
                                End Try
                            End Sub
        ' An empty tip leaves the button with no tooltip.
        If tip <> "" Then mTip.SetToolTip(b, tip)
        Return b
    End Function

    ''' <summary>토글 버튼의 색/글꼴을 활성 여부에 따라 칠한다. 활성은 흰 바탕에 빨간 글자,
    ''' 비활성은 바 배경과 같은 빨간 바탕에 흰 글자.</summary>
    Private Sub ApplyToolStyle(b As Button)
        ' A button whose Tag is not a Func(Of Boolean) is painted as inactive.
        Dim sel = TryCast(b.Tag, Func(Of Boolean))
        Dim isSel = sel IsNot Nothing AndAlso sel()
        b.Font = If(isSel, mToolFontBold, mToolFont)
        If isSel Then
            b.BackColor = Color.White
            b.ForeColor = BarRed
            b.FlatAppearance.BorderColor = Color.White
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(255, 238, 238)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(255, 225, 225)
        Else
            b.BackColor = BarRed
            b.ForeColor = Color.White
            b.FlatAppearance.BorderColor = Color.FromArgb(240, 150, 150)
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(225, 65, 65)
            b.FlatAppearance.MouseDownBackColor = Color.FromArgb(180, 20, 20)
        End If
    End Sub

    ''' <summary>도구 바의 보기 방식 버튼과 모니터별 버튼 그룹을 가르는 얇은 선</summary>
    Private Function MakeGap() As Control
        Return New Label With {.AutoSize = False, .Width = 1, .Height = 18,
            .Margin = New Padding(9, 4, 6, 0), .BackColor = Color.FromArgb(240, 150, 150)}
    End Function

    ''' <summary>보기 방식 + 모니터 구성을 반영해 상단 도구 줄을 만든다. <c>mToolKey</c>에 담긴 모니터 번호
    ''' 구성(+주 모니터 표시)이 바뀔 때만 버튼을 다시 만들고, 그대로면 색만 다시 칠한다.</summary>
    Private Sub BuildTools()
        If Me.IsDisposed Then Return
        ' 모니터 구성 변화 감지용 키. 한 대뿐이면 "" — 전환 버튼이 필요 없다
        Dim key As String = ""
        If mMonitors.Count >= 2 Then
            For Each m In mMonitors
                key &= m.Number & If(m.Primary, "p", "") & ","
            Next
        End If
        ' 구성이 그대로면 도구 바를 다시 만들지 않고 색만 갱신
        If mToolKey IsNot Nothing AndAlso key = mToolKey Then
            For Each ctl As Control In pnlTools.Controls
                Dim btn = TryCast(ctl, Button)
                If btn IsNot Nothing Then ApplyToolStyle(btn)
            Next
            Return
        End If
        mToolKey = key
        pnlTools.SuspendLayout()
        ' Removing from the end keeps the remaining indexes valid; each removed button is also
        ' disposed.
        For i = pnlTools.Controls.Count - 1 To 0 Step -1
            Dim c = pnlTools.Controls(i)
            pnlTools.Controls.RemoveAt(i)
            c.Dispose()
        Next
        ' 보기 방식 토글(화면 비율 맞춤 / 실제 크기)은 모니터 버튼보다 앞에 둔다
        pnlTools.Controls.Add(MakeToolButton("화면 비율 맞춤", Function() Not mActual,
            "상대방 화면을 이 창 크기에 맞춰 봅니다",
            Sub() SetActual(False)))
        pnlTools.Controls.Add(MakeToolButton("실제 크기", Function() mActual,
            "상대방 화면을 실제 크기로 봅니다 (넘치면 스크롤)",
            Sub() SetActual(True)))
        If mMonitors.Count >= 2 Then
            pnlTools.Controls.Add(MakeGap())
            ' 3대 이상이면 "모니터 N개 전체"
            Dim allText = If(mMonitors.Count >= 3, "모니터 " & mMonitors.Count & "개 전체", "듀얼 모니터 전체")
            pnlTools.Controls.Add(MakeToolButton(allText, Function() mSelected < 0,
                "상대방의 모든 모니터를 한 화면에 봅니다",
                Sub() SelectMonitor(-1)))
            For Each m In mMonitors
                ' A fresh local on each pass makes every lambda capture its own monitor index.
                Dim idx = m.Index
                pnlTools.Controls.Add(MakeToolButton(m.Number & "번" & If(m.Primary, "(주)", ""),
                    Function() mSelected = idx,
                    m.Number & "번 모니터(" & m.Bounds.Width & "×" & m.Bounds.Height & ")만 봅니다",
                    Sub() SelectMonitor(idx)))
            Next
        End If
        pnlTools.ResumeLayout()
    End Sub

    Private Sub SelectMonitor(index As Integer)
        ' 이미 선택된 모니터 버튼을 다시 누르면 실제 크기/화면 비율 맞춤을 전환
        If index = mSelected Then
            SetActual(Not mActual)
            Return
        End If
        mSelected = index
        ' 새로 선택한 모니터는 화면 비율 맞춤으로 시작한다
        mSend(CType(Command.SelectMonitor, Byte), BitConverter.GetBytes(index))
        ' Sets the field directly: SetActual would do nothing while already in fit mode, and the
        ' two calls below cover its work.
        mActual = False
        ApplyViewMode()
        BuildTools()
    End Sub

    ''' <summary>"실제 크기로 보기" 토글. 켜면 상대 화면을 원본 해상도로, 끄면 창 비율에
    ''' 맞춤으로.</summary>
    Private Sub SetActual(actual As Boolean)
        ' 같은 상태면 다시 적용할 필요 없음
        If mActual = actual Then Return
        mActual = actual
        ApplyViewMode()
        BuildTools()
    End Sub

    ''' <summary>
    ''' Layout is suspended so that undocking, moving and resizing View cause only one layout pass
    ''' of the scroll panel.
    ''' </summary>
    Private Sub ApplyViewMode()
        pnlScroll.SuspendLayout()
        If mActual Then
            ' 실제 크기: 화면(View)을 원본 해상도로 두고 창보다 크면 스크롤
            Dim rs = RemoteSize()
            View.Dock = DockStyle.None
            ' Before the first frame arrives, View keeps its current size; a later full-frame
            ' Changed event runs this method again.
            If rs.Width > 0 AndAlso rs.Height > 0 Then
                View.Location = New Point(0, 0)
                View.Size = rs
            End If
        Else
            View.Dock = DockStyle.Fill
        End If
        pnlScroll.ResumeLayout()
        View.Invalidate()
    End Sub

    ''' <summary>실제(원본) 해상도. 상대가 아직 화면을 보내지 않았으면 빈 크기</summary>
    Private Function RemoteSize() As Size
        ' Takes the same lock the surface exposes, so the buffer is read while holding it.
        Dim lk = mSurface.Lock
        SyncLock lk
            Dim bf = mSurface.Back
            Return If(bf Is Nothing, Size.Empty, bf.Size)
        End SyncLock
    End Function

    ''' <summary>화면 전체가 바뀐 직후(빈 사각형) 실제 크기 모드이면 레이아웃을 새 원본 해상도에 맞춘다.
    ''' 부분 변경(빈 것이 아닌 사각형)은 무시한다.</summary>
    Private Sub Surface_Changed(r As Rectangle)
        ' Only an empty rectangle, meaning the whole frame changed and possibly its resolution,
        ' leads to a relayout, and only in actual-size mode.
        If Not r.IsEmpty OrElse Not mActual Then Return
        Try
            If IsHandleCreated AndAlso Not IsDisposed Then
                BeginInvoke(CType(AddressOf ApplyViewMode, Action))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>모니터 구성이 바뀌었으면 도구 바를 다시 그린다</summary>
    Private Sub Surface_MonitorsChanged()
        Try
            If IsHandleCreated AndAlso Not IsDisposed Then
                ' The snapshot is taken on the UI thread, just before the bar is rebuilt from it.
                BeginInvoke(CType(Sub()
                                      mMonitors = mSurface.Monitors
                                      mSelected = mSurface.SelectedMonitor
                                      BuildTools()
                                  End Sub, Action))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>창 테두리/제목 표시줄을 빨간색으로, 제목 글자를 흰색으로(Windows 11) 시도</summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            Dim red As Integer = &H1E1ECD      ' COLORREF 0x00BBGGRR — BarRed(205, 30, 30)
            Dim white As Integer = &HFFFFFF    ' COLORREF 흰색
            ' The returned HRESULTs are ignored; where an attribute is not supported the window
            ' keeps its default colours.
            DwmSetWindowAttribute(Handle, 34, red, 4)     ' DWMWA_BORDER_COLOR
            DwmSetWindowAttribute(Handle, 35, red, 4)     ' DWMWA_CAPTION_COLOR
            DwmSetWindowAttribute(Handle, 36, white, 4)   ' DWMWA_TEXT_COLOR
        Catch
        End Try
    End Sub

    ''' <summary>창 가장자리에 바깥쪽이 진하고 안쪽으로 갈수록 옅어지는 빨간 프레임을 그린다</summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        Dim s = ClientSize
        ' Windows 20 px or smaller in either direction get no frame.
        If s.Width > 20 AndAlso s.Height > 20 Then
            ' 1px 선을 10겹 그린다 — 가장 바깥 선은 불투명하고 안쪽으로 갈수록 옅어진다
            For t = 0 To 9
                Dim d = t / 9.0R
                ' Alpha falls off along a 1.6 power curve: layer 0 gets 255, layer 4 gets 100,
                ' layer 9 gets 0.
                Dim a = CInt(255 * (1.0R - d) ^ 1.6)
                Dim col = Color.FromArgb(Math.Max(0, Math.Min(255, a)), 215, 25, 25)
                Dim inset = t
                ' Each layer moves in 1 px; the -1 is needed because DrawRectangle also colours
                ' the right and bottom edge pixels.
                Dim rc As New Rectangle(inset, inset, s.Width - inset * 2 - 1, s.Height - inset * 2 - 1)
                ' 창 배경색으로 먼저 덮은 뒤 반투명 빨간 선을 그린다
                Using bg As New Pen(BackColor)
                    ' Covering with the background colour first keeps repeated paints from
                    ' stacking the translucent red into a darker line.
                    g.DrawRectangle(bg, rc)
                End Using
                Using pen As New Pen(col)
                    g.DrawRectangle(pen, rc)
                End Using
            Next
        End If
    End Sub

    ''' <summary>코드에서 창을 닫는다(사용자가 닫은 경우와 구분)</summary>
    Public Sub CloseByCode()
        ' The flag must be set before Close, because OnFormClosed runs inside that call.
        mClosingByCode = True
        Try
            Close()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            mMonitors = mSurface.Monitors
            mSelected = mSurface.SelectedMonitor
            BuildTools()
            ' 창을 활성화하고 키보드 포커스는 상대 화면에 둔다
            Activate()
            ' Focus goes to View so that keyboard input reaches the remote screen in control mode.
            View.Focus()
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        Try
            ' Without this the surface would keep calling into the closed form and keep it
            ' reachable.
            RemoveHandler mSurface.Changed, AddressOf Surface_Changed
            RemoveHandler mSurface.MonitorsChanged, AddressOf Surface_MonitorsChanged
        Catch
        End Try
        ' 사용자가 직접 닫았으면 알린다
        If Not mClosingByCode AndAlso UserClosed IsNot Nothing Then
            Try : UserClosed() : Catch : End Try
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                tmrEdge.Dispose()
                mTip.Dispose()
                mToolFont.Dispose()
                mToolFontBold.Dispose()
            Catch
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>포커스된 자식(View)을 보이게 하려고 자동 스크롤 위치가 점프하는 것을 막는다</summary>
    Private Class NoJumpScrollPanel
        Inherits Panel
        ''' <summary>
        ''' Returning the current display origin, the present scroll offset, stops focus changes,
        ''' such as View.Focus after each button click, from scrolling the panel.
        ''' </summary>
        Protected Overrides Function ScrollToControl(activeControl As Control) As Point
            Return DisplayRectangle.Location
        End Function
    End Class

End Class

''' <summary>
''' 화면을 보여 주는 쪽 모니터 오른쪽 아래에 떠 있는 안내 — "화면 보여주기가 / 동작 중입니다. /
''' (ESC 키를 누르면 중단됩니다)" 를 흰 외곽선의 빨간 글자로 보여 준다. 배경은 투명하고,
''' 클릭이 통과하며, 활성화되지 않고 Alt+Tab 에도 나타나지 않는다.
''' </summary>
Friend Class ShareOverlay
    Inherits Form

    Private Const Line1 As String = "화면 보여주기가"
    Private Const Line2 As String = "동작 중입니다."
    Private Const Line3 As String = "(ESC 키를 누르면 중단됩니다)"

    Private ReadOnly mBig As Font
    Private ReadOnly mSmall As Font
    ' 투명 처리용 키 색
    Private ReadOnly mKey As Color = Color.FromArgb(255, 0, 255)

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        ' 배경을 TransparencyKey와 같은 색으로 두어 글자만 보이게 하고, 약간 반투명하게
        BackColor = mKey
        TransparencyKey = mKey
        ' Opacity applies to the whole window, text and outline included.
        Opacity = 0.78

        mBig = New Font("맑은 고딕", 22, FontStyle.Bold)
        mSmall = New Font("맑은 고딕", 10, FontStyle.Bold)

        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    ' 표시할 때 활성화하지 않는다
    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            '  LAYERED(&H80000), TRANSPARENT(&H20): 클릭 투명
            '  TOOLWINDOW(&H80): Alt+Tab 비표시
            '  NOACTIVATE(&H8000000): 포커스를 가져가지 않음
            '  TOPMOST(&H8): 항상 위
            cp.ExStyle = cp.ExStyle Or &H80000 Or &H20 Or &H80 Or &H8000000 Or &H8
            ' These flags are in place when the handle is created, so the notice never takes focus
            ' and mouse clicks pass through to the windows beneath it.
            Return cp
        End Get
    End Property

    ''' <summary>캡처하는 화면(없으면 주 모니터)의 작업 영역 오른쪽 아래에 안내를 띄운다</summary>
    Public Sub ShowAt(deviceName As String)
        ' Falls back to the primary screen; an empty name keeps it, and for a matching name the
        ' last match wins.
        Dim target = Screen.PrimaryScreen
        For Each s In Screen.AllScreens
            If deviceName <> "" AndAlso String.Equals(s.DeviceName, deviceName, StringComparison.OrdinalIgnoreCase) Then
                target = s
            End If
        Next

        Dim b = TextRenderer.MeasureText(Line1, mBig)
        Dim c = TextRenderer.MeasureText(Line2, mBig)
        Dim d = TextRenderer.MeasureText(Line3, mSmall)
        ' The box is the widest line plus 24 px wide and the summed line heights plus 20 px high,
        ' placed 16 px in from the working area's bottom-right corner.
        Dim w = Math.Max(b.Width, Math.Max(c.Width, d.Width)) + 24
        Dim h = b.Height + c.Height + d.Height + 20
        Dim wa = target.WorkingArea
        Bounds = New Rectangle(wa.Right - w - 16, wa.Bottom - h - 16, w, h)
        ' Only the first call shows the window; later calls just move and repaint it.
        If Not Visible Then Show()
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        ' Clearing with the key colour makes every pixel not drawn below transparent.
        g.Clear(mKey)
        g.SmoothingMode = SmoothingMode.None
        ' 각 줄을 오른쪽 정렬로, 흰 외곽선을 두른 빨간 글자로 그린다
        Dim y As Single = 6.0!
        Dim lines = {Tuple.Create(Line1, mBig), Tuple.Create(Line2, mBig), Tuple.Create(Line3, mSmall)}
        Using outline As New Pen(Color.White, 4.0!), fill As New SolidBrush(Color.FromArgb(220, 20, 20)),
              far As New StringFormat With {.Alignment = StringAlignment.Far}
            outline.LineJoin = LineJoin.Round
            For Each ln In lines
                Dim sz = TextRenderer.MeasureText(ln.Item1, ln.Item2)
                Using path As New GraphicsPath()
                    ' Converts points to device pixels for AddString: 22 pt at 96 DPI gives 29.33
                    ' px.
                    Dim em As Single = ln.Item2.SizeInPoints * 96.0! / 72.0! * g.DpiX / 96.0!
                    ' With Far alignment and width Width - 12, each line ends 12 px inside the
                    ' right edge.
                    path.AddString(ln.Item1, ln.Item2.FontFamily, CInt(ln.Item2.Style), em,
                        New RectangleF(0, y, Width - 12, sz.Height), far)
                    ' Drawing the 4 px outline first and filling over it leaves about 2 px of
                    ' white showing outside the red glyphs.
                    g.DrawPath(outline, path)
                    g.FillPath(fill, path)
                End Using
                ' Lines are stacked by TextRenderer's measured height, the same measure ShowAt
                ' used to size the window.
                y += sz.Height
            Next
        End Using
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            mBig.Dispose()
            mSmall.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
