' Attaches a drop-down to a toolbar button that lets the user start sharing their own screen
' through a JRemoteViewer2, in control or view mode, or stop sharing. A button click reads the
' viewer's sharing state once, pushes it into the SharePopupPanel and shows the ToolStripDropDown
' under the button. A row click closes the drop-down and calls StartShare or StopShare on the
' viewer. The viewer's ShareStateChanged event drives UpdateButton, the only place that turns the
' Escape hook and the overlay on; it also switches the button text, colour and arrow, and turns
' both off again, as Dispose does. ShareMenuItem is a separate menu item that measures and paints
' a bold title with a grey description line under it and a dot when checked.
Imports HelpMe.JRemoteViewer

Namespace JRemote2

''' <summary>
''' 내 화면 보여주기 드롭다운 메뉴 항목. 항목 하나가 2줄(볼드 제목 + 회색 설명)이고
''' 라디오(점)로 현재 선택이 표시된다. <c>ToolStripMenuItem</c> 을 상속해 표준 메뉴
''' 렌더러가 도는 일반 <c>ToolStrip</c> 안에서 그대로 동작한다(설명 2줄은
''' <c>Text</c> 에 두지 않고 <see cref="Description"/> 로 따로 들고 있다가
''' <see cref="GetPreferredSize"/> / <see cref="OnPaint"/> 에서 직접 그린다).
''' </summary>
Friend Class ShareMenuItem : Inherits ToolStripMenuItem

    ''' <summary>
    ''' OnPaint draws the radio dot from x 10 to 18, so text starting at 26 leaves an 8-pixel gap
    ''' after the dot.
    ''' </summary>
    Private Const PadL As Integer = 26      ' 라디오 점 + 여백 뒤 텍스트 시작 x
    Private Const PadR As Integer = 16      ' 오른쪽 여백
    Private Const PadT As Integer = 6       ' 위 여백
    Private Const Gap As Integer = 1        ' 제목 줄과 설명 줄 사이(한 줄 떨어지게)

    Public Property Description As String

    Private mTitleFont As Font              ' 볼드 제목 글꼴(지연 생성, 크기는 base font + 1.5pt)

    Public Sub New(ByVal title As String, ByVal desc As String)
        MyBase.New(title)
        Description = desc
    End Sub

    Private Function TitleFont() As Font
        ' The font is rebuilt when the item's font family differs from the cached one; a size
        ' change within the same family keeps the cached title font.
        If mTitleFont Is Nothing OrElse Not mTitleFont.FontFamily.Equals(Font.FontFamily) Then
            If mTitleFont IsNot Nothing Then mTitleFont.Dispose()
            mTitleFont = New Font(Font.FontFamily, Font.SizeInPoints + 1.5F, FontStyle.Bold)
        End If
        Return mTitleFont
    End Function

    ''' <summary>
    ''' Width is the wider of the two lines plus both side pads, and height stacks pad, title, gap,
    ''' description and pad; a 120x20 title and a 150x15 description give 150+26+16 = 192 by
    ''' 6+20+1+15+6 = 48.
    ''' </summary>
    Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
        Dim titleSZ As Size = TextRenderer.MeasureText(Text, TitleFont())
        ' If(Description, "") keeps a null description out of the measure call, as OnPaint does
        ' for the draw call.
        Dim descSZ As Size = TextRenderer.MeasureText(If(Description, ""), Font)
        Return New Size(Math.Max(titleSZ.Width, descSZ.Width) + PadL + PadR,
                        PadT + titleSZ.Height + Gap + descSZ.Height + PadT)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        ' The highlight box is inset 2 pixels at the sides and 1 at top and bottom.
        Dim body As Rectangle = New Rectangle(2, 1, Width - 4, Height - 2)

        If Selected AndAlso Enabled Then    ' 선택 강조(하늘색 박스)
            Using b As New SolidBrush(Color.FromArgb(222, 236, 252))
                g.FillRectangle(b, body)
            End Using
            Using p As New Pen(Color.FromArgb(132, 180, 232))
                ' Width and height are reduced by one because DrawRectangle covers one pixel
                ' beyond the given size, which would otherwise clip the right and bottom edges.
                g.DrawRectangle(p, body.X, body.Y, body.Width - 1, body.Height - 1)
            End Using
        End If

        Dim tf As Font = TitleFont()
        ' The title height is measured exactly as in GetPreferredSize, so the description lands at
        ' the y that the preferred size reserved for it.
        Dim titleH As Integer = TextRenderer.MeasureText(Text, tf).Height

        If Checked Then    ' 라디오 점
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using b As New SolidBrush(Color.FromArgb(40, 120, 210))
                ' The 8-pixel dot is centred on the title line; with a 20-pixel title its top is
                ' 6+10-4 = 12, so it spans 12 to 20 around y 16.
                g.FillEllipse(b, 10, PadT + titleH \ 2 - 4, 8, 8)
            End Using
        End If

        Dim titleColor As Color = If(Enabled, Color.FromArgb(25, 25, 25), SystemColors.GrayText)
        Dim descColor As Color = If(Enabled, Color.FromArgb(85, 85, 85), SystemColors.GrayText)
        TextRenderer.DrawText(g, Text, tf, New Point(PadL, PadT), titleColor)
        TextRenderer.DrawText(g, If(Description, ""), Font, New Point(PadL, PadT + titleH + Gap), descColor)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only the lazily made title font is owned here; the base Font belongs to the item.
        If disposing AndAlso mTitleFont IsNot Nothing Then mTitleFont.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class

''' <summary>
''' "내 화면 보여주기" 드롭다운 메뉴 객체. 툴바 버튼을 인자로 받아
''' 클릭 시 드롭다운을 띄우고, 선택한 모드로 <c>viewer.StartShare</c>
''' 를 한다(상태는 <c>viewer.ShareStateChanged</c> 에서 문구/색을 갱신). 선택 시각화,
''' ESC 훅(<c>WH_KEYBOARD_LL</c>), 클릭통과 오버레이 창도 이 클래스가 관리한다.
''' </summary>
Public Class ShareMenu : Implements IDisposable

    Private ReadOnly mButton As Control
    ''' <summary>
    ''' WithEvents lets the Handles clause below receive ShareStateChanged; Dispose sets it to
    ''' Nothing, which detaches that handler.
    ''' </summary>
    Private WithEvents mViewer As JRemoteViewer2
    Private ReadOnly mDrop As ToolStripDropDown        ' 드롭다운(AutoClose)
    Private ReadOnly mHost As ToolStripControlHost     ' SharePopupPanel 호스트
    Private WithEvents mPanel As SharePopupPanel       ' 행 클릭은 RowClicked 이벤트로 수신
    Private ReadOnly mBaseText As String               ' 원래 버튼 문구(후행 공백 제거)
    Private mArrow As Bitmap                           ' 그려 낸 ▼ 비트맵(Dispose 대상)
    Private mArrowSharing As Bitmap                    ' 공유 중일 때의 빨간 ▼ 비트맵(보여주는 중 표시)
    Private mUseImage As Boolean                       ' ▼ 를 Button.Image 로 그렸는지
    ''' <summary>
    ''' Zero means no hook installed, so HookOn and HookOff both turn into no-ops when the hook is
    ''' already in the wanted state.
    ''' </summary>
    Private mHook As IntPtr = IntPtr.Zero              ' WH_KEYBOARD_LL ESC 훅
    Private mHookProc As LowLevelKeyboardProc          ' 델리게이트 수명 유지(GC 수거 방지)
    Private mOverlay As ShareOverlay                   ' 클릭통과 오버레이
    ''' <summary>
    ''' Stays empty when the button's screen cannot be found; the empty value is passed on as-is to
    ''' the viewer and the overlay.
    ''' </summary>
    Private mShareDevice As String = ""                ' 공유 중인 화면 식별자(오버레이 찾기)
    Private mDisposed As Boolean

    Private Delegate Function LowLevelKeyboardProc(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SetWindowsHookEx", SetLastError:=True)>
    Private Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As LowLevelKeyboardProc, ByVal hMod As IntPtr, ByVal dwThreadId As UInteger) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="UnhookWindowsHookEx")>
    Private Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="CallNextHookEx")>
    Private Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetModuleHandle", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    Private Shared Function GetModuleHandle(ByVal lpModuleName As String) As IntPtr
    End Function

    '
    ' 생성자. button 이 디자이너로 만든 버튼이든 코드로 만든 버튼이든 상관없이
    ' 동일하게 동작한다(ButtonBase 이면 ▼ 아이콘을 여기서 그려 Image 에 직접 넣는다).
    '    button 드롭다운을 띄울 버튼
    '    viewer 공유를 시작/중단할 뷰어
    '
    Public Sub New(ByVal button As Control, ByVal viewer As JRemoteViewer2)
        mButton = button
        mViewer = viewer
        ' UpdateButton appends a spacing suffix to this text, so trailing spaces are trimmed to
        ' keep them from adding up.
        mBaseText = button.Text.TrimEnd()

        mPanel = New SharePopupPanel()

        ' AutoSize is off because Button_Click copies the panel's size onto the host before each
        ' show.
        mHost = New ToolStripControlHost(mPanel) With {
            .AutoSize = False,
            .Margin = Padding.Empty,
            .Padding = Padding.Empty
        }

        ' 버튼 클릭 시 띄우는 드롭다운이다.
        ' 렌더러를 흰 배경 + 옅은 테두리 + 드롭 섀도로 바꾼다(눈에 띄게).
        ' 바깥을 누르면 AutoClose 로 닫힌다.
        mDrop = New ToolStripDropDown() With {
            .Padding = New Padding(1),
            .DropShadowEnabled = True,
            .AutoClose = True,
            .Renderer = New PopupRenderer()
        }
        mDrop.Items.Add(mHost)

        ' Only a ButtonBase can carry the arrow bitmaps; for any other control mUseImage stays
        ' False and UpdateButton appends a text " ▼" instead.
        Dim bb As ButtonBase = TryCast(mButton, ButtonBase)
        If bb IsNot Nothing Then    ' 일반 버튼 — ▼ 를 비트맵으로 그려 넣는다
            mArrow = MakeArrow(Color.FromArgb(70, 70, 70))
            mArrowSharing = MakeArrow(Color.FromArgb(200, 30, 30))
            bb.Image = mArrow
            bb.ImageAlign = ContentAlignment.MiddleRight
            bb.TextAlign = ContentAlignment.MiddleCenter
            bb.TextImageRelation = TextImageRelation.Overlay
            ' Right padding of 8 sets the right-aligned arrow in from the edge, while the centred
            ' text overlays the full width.
            bb.Padding = New Padding(0, 0, 8, 0)
            mUseImage = True
        End If

        AddHandler mButton.Click, AddressOf Button_Click
        ' Sets the first text and, if the viewer is already sharing, also installs the hook and
        ' the overlay.
        UpdateButton()
    End Sub

    ' 아래를 가리키는 ▼ 을 비트맵으로 그려 낸다(버튼에 바로 넣는 용도).
    Private Shared Function MakeArrow(ByVal c As Color) As Bitmap
        Dim bmp As New Bitmap(9, 6)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Transparent)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Using b As New SolidBrush(c)
                ' Vertices sit on pixel centres: the two top corners of the 9x6 bitmap and the
                ' bottom middle, giving a down-pointing triangle.
                g.FillPolygon(b, {New PointF(0.5F, 0.5F), New PointF(8.5F, 0.5F), New PointF(4.5F, 5.5F)})
            End Using
        End Using
        Return bmp
    End Function

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim sharing As Boolean = (mViewer IsNot Nothing AndAlso mViewer.IsSharing)    ' 한 번만 읽어 일관되게 — 갱신 타이밍에 상태·문구가 어긋나지 않게
        Dim ctrl As Boolean = (sharing AndAlso mViewer.ShareControl)
        ' Mode values match the row indexes in mPanel_RowClicked: sharing with control gives 0,
        ' view-only sharing gives 1, and not sharing gives -1.
        Dim mode As Integer = If(Not sharing, -1, If(ctrl, 0, 1))    ' 선택 항목: 공유 중이면 상태별, 아니면 라디오 없음
        mPanel.SetState(mode, sharing)    ' 현재 선택 라디오 + 중단 온/오프를 먼저 반영
        ' Copied after SetState, so the host matches whatever size the panel has once the new
        ' state is applied.
        mHost.Size = mPanel.Size
        ' With BelowLeft the point is the drop-down's top-right corner, so its right edge lines up
        ' with the button's right edge, 2 pixels below the button.
        mDrop.Show(mButton, New Point(mButton.Width, mButton.Height + 2), ToolStripDropDownDirection.BelowLeft)    ' 버튼 아래 왼쪽 방향으로 띄운다
    End Sub

    Private Sub mPanel_RowClicked(ByVal index As Integer) Handles mPanel.RowClicked
        ' Closed first, so the drop-down is gone before StartShare may show a message box; indexes
        ' other than 0 to 2 only close it.
        mDrop.Close(ToolStripDropDownCloseReason.ItemClicked)
        Select Case index
            Case 0    ' 컨트롤 공유 시작
                StartShare(True)
            Case 1    ' 보기 공유 시작
                StartShare(False)
            Case 2    ' 공유 중단
                StopShare()
        End Select
    End Sub

    '
    ' 선택한 모드로 공유를 시작한다 — 버튼 문구/색은 이 클래스가
    ' viewer.ShareStateChanged 에서 갱신한다.
    '
    Private Sub StartShare(ByVal control As Boolean)
        If mViewer Is Nothing Then Return
        If Not mViewer.CanShareScreen Then    ' 상대가 화면 보여주기를 지원하지 않으면 차단
            ' The message depends on whether a peer is connected at all or is only unable to
            ' share.
            Dim remoteMsg As String = If(mViewer.IsRemoteConnected,
                "상대 프로그램이 이전 판이라 [내 화면 보여주기]를 쓸 수 없습니다." & vbCrLf & "상대 프로그램을 최신 판으로 업데이트한 뒤 다시 연결해 주세요.",
                "연결된 상대가 없습니다.")
            MessageBox.Show(Me.mButton.FindForm(), remoteMsg, "내 화면 보여주기", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' 버튼이 올라가 있는 모니터를 찾아 캡처 대상으로 넘긴다(못 찾으면 빈값).
        Dim dev As String = ""
        ' Any failure of Screen.FromControl leaves dev empty, and sharing still starts with it.
        Try
            dev = Screen.FromControl(Me.mButton).DeviceName
        Catch ex As Exception
        End Try
        mShareDevice = dev    ' 클릭통과 오버레이는 켤 때 찾는다(여기서는 화면 식별자만 기억)
        mViewer.StartShare(control, dev)
    End Sub

    Private Sub StopShare()
        If mViewer IsNot Nothing Then mViewer.StopShare()
    End Sub

    Private Sub mViewer_ShareStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles mViewer.ShareStateChanged
        UpdateButton()    ' viewer 의 "화면 보여주는 중" 상태에 맞춰 버튼 문구/색 + 클릭통과 오버레이/ESC 훅을 갱신한다
    End Sub

    '
    ' viewer 의 "화면 보여주는 중" 상태에 맞춰 버튼을 갱신한다. 외부에서
    ' 상태가 바뀌어도 ShareStateChanged 로 들어오므로 자동 반영된다.
    '
    Private Sub UpdateButton()
        ' After Dispose this returns at once, so a late call cannot install the hook or the
        ' overlay again.
        If mDisposed Then Return
        Dim sharing As Boolean = (mViewer IsNot Nothing AndAlso mViewer.IsSharing)
        ' With a bitmap arrow, two spaces keep the centred text from running into it; without one,
        ' the arrow is written as text.
        Dim t As String = If(mUseImage, "  ", " ▼")    ' ▼ 아이콘과 겹치지 않게 공백(Button.Image 로 그린 경우)
        Dim bb As ButtonBase = TryCast(mButton, ButtonBase)
        If sharing Then
            mButton.Text = If(mViewer.ShareControl, "보여주는 중(제어)", "보여주는 중(보기)") & t
            mButton.ForeColor = Color.FromArgb(200, 30, 30)
            If mUseImage AndAlso bb IsNot Nothing Then bb.Image = mArrowSharing
            ' HookOn returns early when a hook exists, so repeated ShareStateChanged events never
            ' stack hooks.
            HookOn()
            ShowOverlay()
        Else
            mButton.Text = mBaseText & t
            mButton.ResetForeColor()
            If mUseImage AndAlso bb IsNot Nothing Then bb.Image = mArrow
            HookOff()
            HideOverlay()
        End If
        mButton.Invalidate()
    End Sub

    ' ---- 클릭통과 오버레이 윈도우 ----
    Private Sub ShowOverlay()
        Try
            ' A disposed or missing overlay is replaced, and ShowAt is called on every sharing
            ' update with the current device.
            If mOverlay Is Nothing OrElse mOverlay.IsDisposed Then mOverlay = New ShareOverlay()
            mOverlay.ShowAt(mShareDevice)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub HideOverlay()
        Try
            ' After disposal mOverlay is set to Nothing, so the next ShowOverlay builds a fresh
            ' window.
            If mOverlay IsNot Nothing Then mOverlay.Dispose()    ' 숨김 + 재표시를 위해 Dispose로 
        Catch ex As Exception
        End Try
        mOverlay = Nothing
    End Sub

    ' ---- ESC 저수준 키보드 훅(WH_KEYBOARD_LL) ----
    Private Sub HookOn()
        If mHook <> IntPtr.Zero Then Return
        Try
            mHookProc = New LowLevelKeyboardProc(AddressOf HookCallback)
            ' Thread id 0 makes the low-level hook global; its callback runs on this installing
            ' thread, which must keep pumping messages.
            mHook = SetWindowsHookEx(13, mHookProc, GetModuleHandle(Nothing), 0UI)    ' WH_KEYBOARD_LL = 13
        Catch ex As Exception
            ' On an exception mHook stays zero, as it does when SetWindowsHookEx returns zero, so
            ' the next UpdateButton while sharing tries again.
            mHook = IntPtr.Zero
        End Try
    End Sub

    Private Sub HookOff()
        If mHook = IntPtr.Zero Then Return
        Try
            UnhookWindowsHookEx(mHook)
        Catch ex As Exception
        End Try
        mHook = IntPtr.Zero
    End Sub

    Private Function HookCallback(ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        Try
            ' For a low-level keyboard hook, wParam carries the keyboard message id.
            Dim msg As Integer = wParam.ToInt32()
            If nCode >= 0 AndAlso (msg = 256 OrElse msg = 260) Then    ' WM_KEYDOWN(256)/WM_SYSKEYDOWN(260)
                Dim vk As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(lParam, 0)    ' KBDLLHOOKSTRUCT.vkCode @0 (x86/x64 동일)
                Dim flags As Integer = System.Runtime.InteropServices.Marshal.ReadInt32(lParam, 8)    ' .flags @8 — LLKHF_INJECTED(0x10)이면 SendKeys 등 프로그램 주입
                ' The handle check is needed because BeginInvoke needs a window handle; it queues
                ' StopShare on the button's UI thread so the callback returns at once.
                If vk = 27 AndAlso (flags And &H10) = 0 AndAlso mButton.IsHandleCreated Then    ' VK_ESCAPE, 사람이 누른 실제 키만
                    mButton.BeginInvoke(New System.Action(AddressOf StopShare))
                End If
            End If
        Catch ex As Exception
        End Try
        ' Escape is always passed on, never swallowed, and the catch above keeps exceptions from
        ' reaching native code.
        Return CallNextHookEx(mHook, nCode, wParam, lParam)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose returns here, so the hook, overlay and bitmaps are released only once.
        If mDisposed Then Return
        mDisposed = True
        HookOff()
        HideOverlay()
        Try
            RemoveHandler mButton.Click, AddressOf Button_Click
            Dim bb As ButtonBase = TryCast(mButton, ButtonBase)
            ' The image is cleared before the bitmaps are disposed, so the button never paints a
            ' disposed bitmap.
            If bb IsNot Nothing AndAlso mUseImage Then bb.Image = Nothing
            mDrop.Dispose()    ' 소유(부모) 드롭다운이 호스트/패널까지 내린다
            If mArrow IsNot Nothing Then mArrow.Dispose()
            If mArrowSharing IsNot Nothing Then mArrowSharing.Dispose()
        Catch ex As Exception
        End Try
        ' This also detaches the ShareStateChanged handler wired through WithEvents.
        mViewer = Nothing
    End Sub

    ' 흰 배경 + 옅은 테두리로 그리는 미니멀 렌더러.
    Private Class PopupRenderer : Inherits ToolStripRenderer
        Protected Overrides Sub OnRenderToolStripBackground(ByVal e As ToolStripRenderEventArgs)
            ' Clear fills the whole drop-down surface white before its items are drawn.
            e.Graphics.Clear(Color.White)
        End Sub
        Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)
            Using p As New Pen(Color.FromArgb(196, 202, 212))
                ' The border is drawn one pixel inside the width and height so all four edges stay
                ' visible.
                e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
            End Using
        End Sub
    End Class

End Class

End Namespace
