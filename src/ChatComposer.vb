' Builds a bottom-docked composer panel that takes over a caller's RichTextBox, places optional
' chip controls in wrapping rows above it, draws a rounded card around it and puts a round send
' button in the card's lower-right corner. Height changes flow one way: a grip drag or a change in
' chip row count updates the clamped input height or row count, PreferredTotalHeight recomputes
' the panel height, FitHost grows or shrinks the host by the difference, and OnLayout repositions
' chips, button and input. The input height is read from the current user's registry at
' construction and written back when a drag ends. RoundSendButton only paints and tracks hover and
' press; the composer wires its Click to the send action.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' 입력 영역(콤포저) — VS Code Copilot 처럼 입력칸이 중앙해지는 영역 하나를 View 에 꽉 채운다.
'''  · 상단 칩 행(전송 방식·모델 — 작은 필이라 일반 단계로)
'''  · 입력 박스(둥근 카드 + 포커스 보더) — 높이는 드래그 그립(상단 _ )으로
'''    조절, 최대/최소 제한, 재시작 후에도 유지(레지스트리 저장)
'''  · 우하단 둥근 전송 버튼
''' Enter=전송 / Shift+Enter=줄바꿈 은 입력칸 자체에서 처리된다.
''' </summary>
Public Class ChatComposer
    Inherits Panel

    Public Shared ReadOnly Accent As Color = Color.FromArgb(37, 99, 235)
    Public Shared ReadOnly Line As Color = Color.FromArgb(203, 213, 225)
    Public Shared ReadOnly AreaBack As Color = Color.FromArgb(248, 249, 251)

    Public Const MaxInputHeight As Integer = 200
    Public Const MinInputHeight As Integer = 40

    Private Const PadX As Integer = 12
    Private Const PadTop As Integer = 8
    Private Const PadBottom As Integer = 10
    Private Const ChipRowH As Integer = 34
    Private Const BoxPad As Integer = 8
    Private Const SendSize As Integer = 36

    Private ReadOnly mInput As RichTextBox
    Private ReadOnly mSendAction As Action
    Private ReadOnly mSend As RoundSendButton
    Private ReadOnly mChips As Panel
    ''' <summary>
    ''' Natural widths of pill-styled chips only; LayoutChips shrinks just the chips found here, and
    ''' icon chips fall back to their current Width.
    ''' </summary>
    Private ReadOnly mNatW As New Dictionary(Of Control, Integer)
    Private mHasChips As Boolean
    Private mChipRows As Integer = 1
    ''' <summary>
    ''' Re-entrancy guard: setting Height or child bounds inside OnLayout raises layout again, and
    ''' this flag makes the nested call return at once.
    ''' </summary>
    Private mInLayout As Boolean
    Private ReadOnly mHost As Control
    Private ReadOnly mKey As String

    Private mInputH As Integer
    ''' <summary>
    ''' Screen Y where the current grip drag started, or Integer.MinValue when no drag is in
    ''' progress (a screen above the primary one has negative Y).
    ''' </summary>
    Private mDragY As Integer = Integer.MinValue
    Private mDragStartH As Integer

    Private Shared ReadOnly GetStateMethod As MethodInfo =
        GetType(Control).GetMethod("GetState", BindingFlags.Instance Or BindingFlags.NonPublic)

    ''' <summary>
    ''' Shared by the send button and any caller; an exception thrown by the send action is
    ''' swallowed here.
    ''' </summary>
    Public Sub SendNow()
        Try
            mSendAction?.Invoke()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' input    : 호출부의 RichTextBox. 부모를 이 영역으로 옮겨 안에서 전권 관리한다.
    ''' host     : 이 영역이 붙는 부모(보통 부모 패널). 내용량에 맞춰 host.Height 를 자동 증감시킨다.
    ''' send     : Enter / 전송 버튼 공통 동작.
    ''' chips    : 상단 칩 행에 올릴 컨트롤들(이미지 칩은 테두리 없는 아이콘 버튼, 일반은 둥근 사각 필).
    ''' settingsKey: 입력칸 높이 저장 키(전송 방식별).
    ''' </summary>
    Public Sub New(input As RichTextBox, host As Control, send As Action,
                   chips As IEnumerable(Of Control), settingsKey As String)
        mInput = input
        mHost = host
        mKey = settingsKey
        mSendAction = send
        DoubleBuffered = True
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        BackColor = AreaBack
        Dock = DockStyle.Bottom

        ' Initial height is the input's current height minus the card padding, clamped: a
        ' 100-pixel input gives 84, a 30-pixel one gives 14, raised to 40.
        Dim defaultH As Integer = Math.Max(MinInputHeight,
            Math.Min(MaxInputHeight, input.Height - BoxPad * 2))
        mInputH = LoadHeight(defaultH)

        mChips = New Panel() With {.BackColor = AreaBack, .Margin = Padding.Empty, .Padding = Padding.Empty}
        If chips IsNot Nothing Then
            For Each c As Control In chips
                If c Is Nothing Then Continue For
                ' Detaches each chip from any previous container before it is restyled and added
                ' to the chip row.
                c.Parent = Nothing
                c.Margin = New Padding(0, 0, 6, 0)
                c.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                Dim b As ButtonBase = TryCast(c, ButtonBase)
                ' Buttons with an image and no text become borderless icon chips at least 28 wide
                ' and exactly 28 tall; other buttons become pills.
                If b IsNot Nothing AndAlso b.Image IsNot Nothing AndAlso String.IsNullOrEmpty(b.Text) Then
                    ' 전송방식 — 테두리 없는 아이콘 버튼
                    b.FlatStyle = FlatStyle.Flat
                    b.FlatAppearance.BorderSize = 0
                    b.BackColor = AreaBack
                    b.Size = New Size(Math.Max(28, b.Width), 28)
                ElseIf b IsNot Nothing Then
                    ' 모델 — 둥근 사각 필
                    ChatView.MakePill(b, False, True, 9.0F)
                    ' Records the pill's width right after styling, then re-measures on text
                    ' change as text width plus 28, at least 56, and relays out so rows can
                    ' rewrap.
                    mNatW(c) = b.Width
                    AddHandler b.TextChanged, Sub()
                        mNatW(c) = Math.Max(56, TextRenderer.MeasureText(b.Text, b.Font).Width + 28)
                        PerformLayout()
                    End Sub
                Else
                    c.BackColor = AreaBack
                End If
                ' Hiding or showing any chip can change the row count, so layout is rerun.
                AddHandler c.VisibleChanged, Sub() PerformLayout()
                mChips.Controls.Add(c)
            Next
        End If
        mHasChips = mChips.Controls.Count > 0
        mChips.Visible = mHasChips
        Controls.Add(mChips)

        ' 입력칸을 이 영역으로 이관
        input.Parent = Me
        input.Dock = DockStyle.None
        input.Anchor = AnchorStyles.None
        input.BorderStyle = BorderStyle.None
        input.BackColor = Color.White
        ChatView.StyleChatInput(input, "메시지를 입력하고 Enter 를 누르세요" & vbCrLf & "줄바꿈은 Shift+Enter")
        AddHandler input.GotFocus, Sub() Invalidate()
        AddHandler input.LostFocus, Sub() Invalidate()

        mSend = New RoundSendButton()
        AddHandler mSend.Click, Sub() SendNow()
        Controls.Add(mSend)

        ' Sizes the panel first, then FitHost(0) sets the host to its visible top-docked siblings
        ' plus this panel.
        Height = PreferredTotalHeight()
        FitHost(0)
    End Sub

    Private Function PreferredTotalHeight() As Integer
        ' Example with one chip row and an 84-pixel input: 8 + 34 + 84 + 16 + 10 = 152.
        Return PadTop + If(mHasChips, ChipRowH * mChipRows, 0) + mInputH + BoxPad * 2 + PadBottom
    End Function

    ''' <summary>입력칸 높이(일반 드래그 조절)와 부모 패널 자동 증감까지 한 번에.</summary>
    Public Property InputHeight As Integer
        Get
            Return mInputH
        End Get
        Set(value As Integer)
            ' Values outside 40..200 are clamped; an unchanged result returns early so a drag past
            ' a limit does no layout or repaint.
            value = Math.Max(MinInputHeight, Math.Min(MaxInputHeight, value))
            If value = mInputH Then Return
            Dim old As Integer = Height
            mInputH = value
            Height = PreferredTotalHeight()
            ' Passes only the height difference, so the host grows or shrinks by exactly what this
            ' panel changed.
            FitHost(Height - old)
            PerformLayout()
            Invalidate()
        End Set
    End Property

    ''' <summary>입력영역 자체 크기에 맞춰 부모 패널 높이를 조절.</summary>
    Private Sub FitHost(delta As Integer)
        Try
            If mHost Is Nothing Then Return
            ' A zero delta means a full recompute: sum every other visible top-docked child of the
            ' host and add this panel's height.
            If delta = 0 Then
                Dim total As Integer = 0
                For Each c As Control In mHost.Controls
                    If c IsNot Me AndAlso c.Visible AndAlso c.Dock = DockStyle.Top Then total += c.Height
                Next
                mHost.Height = total + Height
            Else
                ' Incremental path never lets the host become shorter than this panel.
                mHost.Height = Math.Max(Height, mHost.Height + delta)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>입력박스(둥근 카드) 영역 — 칩 행 아래.</summary>
    Private Function BoxRect() As Rectangle
        Dim top As Integer = PadTop + If(mHasChips, ChipRowH * mChipRows, 0)
        ' Card height is the input height plus padding on both sides; width never drops below 60
        ' even in a very narrow panel.
        Return New Rectangle(PadX, top, Math.Max(60, ClientSize.Width - PadX * 2), mInputH + BoxPad * 2)
    End Function

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' Layout can fire while the constructor is still adding children, before mChips or mSend
        ' are assigned, so it waits until both exist.
        If mChips Is Nothing OrElse mSend Is Nothing OrElse mInLayout Then Return
        mInLayout = True
        Try
            Dim iw As Integer = Math.Max(PadBottom, ClientSize.Width - PadX * 2)
            ' 칩이 한 줄을 넘치면 줄바꿈
            If mHasChips Then
                ' Row count may change with width; when it does, the panel and host are resized
                ' before the children are placed.
                Dim rows As Integer = Math.Max(1, LayoutChips(iw))
                If rows <> mChipRows Then
                    Dim old As Integer = Height
                    mChipRows = rows
                    Height = PreferredTotalHeight()
                    FitHost(Height - old)
                End If
                mChips.SetBounds(PadX, PadTop, iw, mChipRows * ChipRowH - 6)
            End If
            Dim r As Rectangle = BoxRect()
            ' With the input height at least 40 the card is at least 56 tall, so this radius works
            ' out to 22.
            Dim rad As Integer = Math.Min(22, r.Height \ 2)
            ' Vertical offset uses at most 52 of the card height: (52 - 36) \ 2 = 8, so the button
            ' sits 8 pixels above the card's bottom and 8 from its right edge.
            mSend.SetBounds(r.Right - SendSize - 8,
                            r.Bottom - SendSize - Math.Max(4, (Math.Min(r.Height, 52) - SendSize) \ 2),
                            SendSize, SendSize)
            ' Input starts half a radius in from the card's left edge and stops 6 pixels before
            ' the send button.
            mInput.SetBounds(r.Left + Math.Max(8, rad \ 2), r.Top + BoxPad - 2,
                             Math.Max(20, mSend.Left - (r.Left + Math.Max(8, rad \ 2)) - 6), mInputH + 4)
        Finally
            mInLayout = False
        End Try
    End Sub

    Private Shared Function WantsVisible(c As Control) As Boolean
        Try
            ' Reads the chip's state through the non-public Control.GetState with argument 2; if
            ' reflection finds nothing or throws, Visible is used instead.
            If GetStateMethod IsNot Nothing Then Return CBool(GetStateMethod.Invoke(c, New Object() {2}))
        Catch
        End Try
        Return c.Visible
    End Function

    Private Function NaturalWidth(c As Control) As Integer
        Dim w As Integer
        If mNatW.TryGetValue(c, w) Then Return w
        Return c.Width
    End Function

    ''' <summary>칩 행 배치 — 한 줄에 다 들어가지 않으면 긴 칩(모델 등)을 압축하고 줄바꿈. 필요한 줄 수 반환.</summary>
    Private Function LayoutChips(avail As Integer) As Integer
        Dim vis As New List(Of Control)
        For Each c As Control In mChips.Controls
            If WantsVisible(c) Then vis.Add(c)
        Next
        If vis.Count = 0 Then Return 1
        Dim total As Integer = 0
        For Each c As Control In vis
            total += NaturalWidth(c) + 6
        Next
        ' Compression applies only when the natural widths plus 6-pixel gaps, without the trailing
        ' gap, exceed the available width.
        Dim compress As Boolean = total - 6 > avail
        Dim x As Integer = 0, r As Integer = 0
        For Each c As Control In vis
            Dim w As Integer = NaturalWidth(c)
            ' Example in 300 pixels: a 28 icon plus pills of 150 and 140 need 330, so the pills
            ' shrink by 14 to 136 and 126; the icon sits at 0, the first pill at 34, and 176 + 126
            ' exceeds 300, so the second pill wraps to row 1 and 2 is returned.
            If compress AndAlso mNatW.ContainsKey(c) Then w = Math.Max(44, w - 14)
            ' A chip at the start of a row never wraps, so a chip wider than the row stays on its
            ' own row.
            If x > 0 AndAlso x + w > avail Then
                r += 1 : x = 0
            End If
            ' Centers each chip vertically in its 34-pixel row, minus the 6-pixel gap under the
            ' row.
            c.SetBounds(x, r * ChipRowH + Math.Max(0, (ChipRowH - 6 - c.Height) \ 2), w, c.Height)
            x += w + 6
        Next
        Return r + 1
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' 상단 구분선
        Using p = New Pen(Color.FromArgb(229, 231, 235))
            g.DrawLine(p, 0, 0, Width, 0)
        End Using
        ' 드래그 그립 표시(가운데 작은 막대)
        Using p = New Pen(Color.FromArgb(203, 213, 225), 2)
            ' Grip bar is drawn at y = 4, inside the 10-pixel band that InGrip treats as
            ' draggable.
            g.DrawLine(p, Width \ 2 - 14, 4, Width \ 2 + 14, 4)
        End Using
        ' 입력박스 카드(흰 배경 + 보더, 포커스 시 강조) — 카드 자체가 입력칸이 됨
        Dim r As Rectangle = BoxRect()
        Dim rad As Integer = Math.Min(22, r.Height \ 2)
        Using path As GraphicsPath = RoundRect(r, rad)
            Using b = New SolidBrush(Color.White)
                g.FillPath(b, path)
            End Using
            ' Focus is read at paint time; the input's GotFocus and LostFocus handlers invalidate
            ' so the border color follows.
            Dim focused As Boolean = mInput.Focused
            Using p = New Pen(If(focused, Accent, Line), If(focused, 1.6F, 1.0F))
                g.DrawPath(p, path)
            End Using
        End Using
    End Sub

    Friend Shared Function RoundRect(r As Rectangle, radius As Integer) As GraphicsPath
        Dim p As New GraphicsPath()
        ' d is the corner diameter, at least 2 so a zero radius still produces valid arcs.
        Dim d As Integer = Math.Max(2, radius * 2)
        ' Half-pixel inset puts a 1-pixel stroke on pixel centers and keeps it inside r.
        Dim fr As New RectangleF(r.X + 0.5F, r.Y + 0.5F, r.Width - 1, r.Height - 1)
        p.AddArc(fr.X, fr.Y, d, d, 180, 90)
        p.AddArc(fr.Right - d, fr.Y, d, d, 270, 90)
        p.AddArc(fr.Right - d, fr.Bottom - d, d, d, 0, 90)
        p.AddArc(fr.X, fr.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    ' ─── 상단 드래그 그립 — 마우스 드래그로 입력칸 높이 조절(스냅 없음 — 최소↔최대 몇 픽셀을 직접 잡아 늘린다)
    Private Function InGrip(y As Integer) As Boolean
        ' Top 10 pixels of the panel form the grip band; PadBottom is reused as its height.
        Return y >= 0 AndAlso y < PadBottom
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If mDragY <> Integer.MinValue Then
            ' Uses screen coordinates because the panel moves while it resizes; dragging up
            ' increases the height, e.g. a start height of 84 and a 30-pixel upward move gives
            ' 114.
            InputHeight = mDragStartH + (mDragY - MousePosition.Y)
        Else
            Cursor = If(InGrip(e.Y), Cursors.HSplit, Cursors.Default)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button = MouseButtons.Left AndAlso InGrip(e.Y) Then
            mDragY = MousePosition.Y
            mDragStartH = mInputH
            ' Capturing the mouse keeps move and up events arriving here when the pointer leaves
            ' the panel during a drag.
            Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If mDragY <> Integer.MinValue Then
            mDragY = Integer.MinValue
            Capture = False
            ' Height is saved once per drag, when the button is released, not on every move.
            SaveHeight(mInputH)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' During a drag the split cursor is kept even when the pointer leaves.
        If mDragY = Integer.MinValue Then Cursor = Cursors.Default
    End Sub

    ' ─── 입력칸 높이 저장(HKCU\Software\LanvibexCS\ChatInput, DWORD "<key>_Height") ───
    Private Function LoadHeight(defaultH As Integer) As Integer
        Try
            Using k = Registry.CurrentUser.OpenSubKey("Software\LanvibexCS\ChatInput")
                If k IsNot Nothing Then
                    Dim v = k.GetValue(mKey & "_Height")
                    If v IsNot Nothing Then
                        ' Stored values are clamped to 40..200; a value CInt cannot convert throws
                        ' and falls through to the default.
                        Return Math.Max(MinInputHeight, Math.Min(MaxInputHeight, CInt(v)))
                    End If
                End If
            End Using
        Catch
        End Try
        Return defaultH
    End Function

    Private Sub SaveHeight(h As Integer)
        Try
            Using k = Registry.CurrentUser.CreateSubKey("Software\LanvibexCS\ChatInput")
                ' Value name is the settings key plus "_Height", so each key keeps its own height.
                k.SetValue(mKey & "_Height", h, RegistryValueKind.DWord)
            End Using
        Catch
        End Try
    End Sub

End Class

''' <summary>둥근 "전송" 버튼 — 화살표 아이콘 + 배경(채움/호버/눌림/비활성).</summary>
Public Class RoundSendButton
    Inherits Control

    Private mHover As Boolean
    Private mDown As Boolean

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor Or
                 ControlStyles.ResizeRedraw, True)
        ' Not selectable, so clicking the button does not take focus away from the input.
        SetStyle(ControlStyles.Selectable, False)
        BackColor = Color.Transparent
        Cursor = Cursors.Hand
        Size = New Size(36, 36)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Disabled wins over pressed, pressed over hover, and hover over the normal accent color.
        Dim col As Color = If(Not Enabled, Color.FromArgb(160, 174, 192),
               If(mDown, Color.FromArgb(30, 64, 175),
               If(mHover, Color.FromArgb(29, 78, 216), ChatComposer.Accent)))
        Dim r As New RectangleF(0.5F, 0.5F, Width - 1.5F, Height - 1.5F)
        Using b = New SolidBrush(col)
            g.FillEllipse(b, r)
        End Using
        ' 오른쪽을 향한 채워진 삼각 화살표
        Dim cx As Single = Width / 2.0F, cy As Single = Height / 2.0F
        ' Arrow points are designed on a 36-pixel button; u scales them to other sizes.
        Dim u As Single = Width / 36.0F
        ' Fourth point sits inside the left edge, cutting a notch so the triangle reads as an
        ' arrowhead.
        Dim pts() As PointF = {New PointF(cx - 8 * u, cy - 7 * u), New PointF(cx + 9 * u, cy),
                               New PointF(cx - 8 * u, cy + 7 * u), New PointF(cx - 5 * u, cy)}
        Using b = New SolidBrush(Color.White)
            g.FillPolygon(b, pts)
        End Using
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        mHover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        ' Clears the pressed state too, so leaving while held does not leave the button drawn
        ' pressed.
        mHover = False : mDown = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        mDown = True : Invalidate() : MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        mDown = False : Invalidate() : MyBase.OnMouseUp(e)
    End Sub

End Class
