' Draws a strip of clickable tiles for the remote computer's monitors: one all-screens tile on the
' left and, beside it, one tile per monitor, placed in proportion to where the monitors sit.
' Reload pulls the monitor list and the current selection from the assigned viewer. ArrangeItems
' turns the client size into tile rectangles in mItems, and OnPaint draws them in that list order.
' The mouse handlers hit-test against the same rectangles to track hover and update the tooltip; a
' left click either selects a monitor through the viewer or flips the actual-size flag, then
' raises FitRequested. mItems must be rebuilt whenever the monitors, size or font change, which
' Reload, OnResize and OnFontChanged do before repainting.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports JRemote

Namespace JRemote2


<ToolboxItem(True)>
Public Partial Class MonitorPicker
    Inherits UserControl
    ''' <summary>
    ''' Raised only when the two-or-more-monitors state flips, as computed at the end of Reload.
    ''' </summary>
    Public Event ChoiceChanged As EventHandler

    ''' <summary>
    ''' 전체/단일 모니터 바뀜 알림. actualSize = 실제크기(1:1) 토글
    ''' 여부. 사용자가 모니터를 선택/토글할 때만 발생한다.
    ''' </summary>
    Public Event FitRequested(sender As Object,
                              actualSize As Boolean)
    ''' <summary>
    ''' Index of the all-screens tile and the selection value that means every monitor; monitor
    ''' tiles use MonitorInfo.Index instead.
    ''' </summary>
    Private Const AllIndex As Integer = -1
    ''' <summary>
    ''' Sentinel for no tile under the mouse; it is kept apart from AllIndex so hovering nothing
    ''' never matches the all-screens selection.
    ''' </summary>
    Private Const NoItem As Integer = Integer.MinValue
    ''' <summary>
    ''' Outer margin in pixels around the tile strip; ArrangeItems subtracts it twice from both
    ''' width and height.
    ''' </summary>
    Private Const Pad As Integer = 6
    Private Const BorderW As Integer = 3
    Private Const Radius As Single = 7.0F

    '----[ 팔레트 — 스마트톡 DarkTheme 와 같은 값 ]----
    Private Shared ReadOnly Property ColPanel As Color
        Get
            ' Each palette colour reads the shared Dark flag on every call, so a change to Dark
            ' shows on the next paint.
            Return If(Dark, Color.FromArgb(30, 34, 42),
                            Color.FromArgb(247, 248, 250))
        End Get
    End Property
    Private Shared ReadOnly Property ColBorder As Color
        Get
            Return If(Dark, Color.FromArgb(63, 72, 87),
                            Color.FromArgb(203, 209, 217))
        End Get
    End Property
    Private Shared ReadOnly Property ColHoverBorder As Color
        Get
            Return If(Dark, Color.FromArgb(96, 165, 250),
                            Color.FromArgb(140, 168, 206))
        End Get
    End Property
    Private Shared ReadOnly Property ColText As Color
        Get
            Return If(Dark, Color.FromArgb(226, 232, 240),
                            Color.FromArgb(33, 37, 43))
        End Get
    End Property

    Private Shared ReadOnly Property ColSubText As Color
        Get
            Return If(Dark, Color.FromArgb(148, 163, 184),
                            Color.FromArgb(112, 119, 128))
        End Get
    End Property
    Private Shared ReadOnly Property ColHover As Color
        Get
            Return If(Dark, Color.FromArgb(49, 58, 74),
                            Color.FromArgb(244, 248, 253))
        End Get
    End Property
    Private Shared ReadOnly Property ColAccent As Color
        Get
            Return If(Dark, Color.FromArgb(96, 165, 250),
                            Color.FromArgb(37, 117, 220))
        End Get
    End Property
    Private Shared ReadOnly Property ColSelBack As Color
        Get
            Return If(Dark, Color.FromArgb(30, 58, 110),
                            Color.FromArgb(232, 241, 253))
        End Get
    End Property
    Private Shared ReadOnly Property ColSelHover As Color
        Get
            Return If(Dark, Color.FromArgb(37, 68, 125),
                            Color.FromArgb(222, 235, 252))
        End Get
    End Property

    '----[ 스마트톡 DarkTheme.Dark 와 같은 패턴 — 뷰어가 세팅한다 ]---=
    Public Shared Property Dark As Boolean

    ''' <summary>
    ''' WithEvents wires mViewer_MonitorsChanged to whichever viewer is assigned; setting the field
    ''' to Nothing detaches the handler.
    ''' </summary>
    Private WithEvents mViewer As JRemoteViewer2
    Private mMonitors As New List(Of MonitorInfo)
    ''' <summary>
    ''' Either AllIndex or a monitor's Index; painting, clicks and tooltips compare it against
    ''' Item.Index.
    ''' </summary>
    Private mSelected As Integer = AllIndex
    ''' <summary>
    ''' False means the selected tile is shown fitted and True means 1:1; it is cleared whenever a
    ''' different tile is picked.
    ''' </summary>
    Private mActual As Boolean                  '선택 모니터의 실제크기 토글
    ''' <summary>
    ''' Cached result of the last Reload, so ChoiceChanged fires only on a change.
    ''' </summary>
    Private mHasChoice As Boolean
    Private mHover As Integer = NoItem
    ''' <summary>
    ''' Rebuilt by ArrangeItems: entry 0 is the all-screens tile and the rest follow mMonitors
    ''' order; painting and hit-testing both walk this list.
    ''' </summary>
    Private ReadOnly mItems As New List(Of Item)
    Private ReadOnly mTip As New ToolTip With {
        .InitialDelay = 400, .ReshowDelay = 100, .AutoPopDelay = 8000}
    ''' <summary>
    ''' Last text given to the tooltip, so mouse moves that stay on one tile don't reset it.
    ''' </summary>
    Private mTipText As String = ""

    Public Sub New()
        ' Double-buffered user painting with redraw on resize avoids flicker while OnPaint clears
        ' and redraws the whole control.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or
                 ControlStyles.UserPaint, True)
        BackColor = ColPanel
        Cursor = Cursors.Hand
    End Sub

    '''<summary>컨트롤러 윈도우의 뷰어. 폼 디자이너에 노출하지 않는다
    '''- 뷰어가 런타임에 세팅한다.</summary>
    <Browsable(False), DesignerSerializationVisibility(
        DesignerSerializationVisibility.Hidden)>
    Public Property Viewer As JRemoteViewer2
        Get
            Return mViewer
        End Get
        Set
            ' Assigning a viewer pulls its monitors and selection at once, so the picker is filled
            ' without waiting for MonitorsChanged.
            mViewer = Value
            Reload()
        End Set
    End Property

    '''<summary>선택 의미가 있는가(모니터 2개 이상).</summary>
    <Browsable(False)>
    Public ReadOnly Property HasChoice As Boolean
        Get
            Return mHasChoice
        End Get
    End Property

    '''<summary>선택 모니터의 실제크기(1:1) 토글. 뷰어 쪽에서도 켜고 끔.</summary>
    <Browsable(False), DesignerSerializationVisibility(
        DesignerSerializationVisibility.Hidden)>
    Public Property ActualSize As Boolean
        Get
            Return mActual
        End Get
        Set
            ' An equal value returns early with no repaint or tooltip reset; unlike a click, this
            ' setter never raises FitRequested.
            If mActual = Value Then Exit Property
            mActual = Value
            RefreshTip(True)
            Invalidate()
        End Set
    End Property

    Private Sub mViewer_MonitorsChanged(sender As Object, e As EventArgs) _
    Handles mViewer.MonitorsChanged
        Reload()
    End Sub

    Private Sub Reload()
        ' With no viewer, the picker resets to no monitors with all screens selected.
        If mViewer IsNot Nothing Then
            mMonitors = mViewer.Monitors
            mSelected = mViewer.SelectedMonitor
        Else
            mMonitors = New List(Of MonitorInfo)
            mSelected = AllIndex
        End If
        ' A Nothing list from the viewer is treated as empty, so the later Count checks and loops
        ' stay valid.
        If mMonitors Is Nothing Then mMonitors = New List(Of MonitorInfo)
        ArrangeItems()
        ' Layout is rebuilt before the tooltip so the hover text matches the new tiles.
        RefreshTip(True)
        Invalidate()
        ' Choosing only matters with two or more monitors; zero or one monitor leaves HasChoice
        ' False.
        Dim has = mMonitors.Count >= 2
        If has <> mHasChoice Then
            mHasChoice = has
            RaiseEvent ChoiceChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Private Function AllTopText() As String
        ' Fewer than three monitors gives the fixed two-monitor label; otherwise the label carries
        ' the count.
        If mMonitors.Count < 3 Then Return "듀얼 모니터"
        Return "모니터 " & mMonitors.Count & "개"
    End Function

    ''' <summary>컨트롤 크기에서 칸 레이아웃을 다시 잰다.</summary>
    Private Sub ArrangeItems()
        ' Clearing first means a control too small (under 40 wide, or under 16 tall inside the
        ' padding) ends up with no tiles, so nothing is drawn or clickable.
        mItems.Clear()
        Dim cw = ClientSize.Width
        Dim ch = ClientSize.Height - Pad * 2
        If cw < 40 OrElse ch < 16 Then Return

        Dim allW As Integer
        Using f1 = MakeFont(AllFontPx(ch), FontStyle.Bold),
              f2 = MakeFont(AllFontPx(ch), FontStyle.Regular)
            Dim need = Math.Max(TextRenderer.MeasureText(AllTopText(), f1).Width,
                                TextRenderer.MeasureText("전체 화면 보기", f2).Width)
            ' The all-screens tile is at least 1.3 times as wide as it is tall, and wide enough
            ' for the wider of its two labels plus 24 px; for example, ch 48 gives a floor of 62.
            allW = Math.Max(CInt(ch * 1.3), need + 24)
        End Using
        ' The gap between the tile and the map is 12% of the width, clamped to 12–64; at 400 wide
        ' it is 48.
        Dim gap = Math.Max(12, Math.Min(64, CInt(cw * 0.12)))
        ' The tile is then capped at 42% of the padded width but never below 40; at 400 wide the
        ' cap is CInt(388 × 0.42) = 163.
        allW = Math.Min(allW, Math.Max(40, CInt((cw - Pad * 2) * 0.42)))

        mItems.Add(New Item With {.Index = AllIndex,
                                  .Rect = New Rectangle(Pad, Pad, allW, ch)})

        '전체 모니터는 물리 배치를 그대로 (비율 유지)
        Dim mapArea = New Rectangle(Pad + allW + gap, Pad,
                                    cw - Pad * 2 - allW - gap, ch)
        ' A map area that is too narrow, or an empty monitor list, leaves only the all-screens
        ' tile.
        If mapArea.Width < 16 OrElse mMonitors.Count = 0 Then Return
        Dim u = MonitorInfo.UnionOf(mMonitors)
        If u.Width <= 0 OrElse u.Height <= 0 Then Return
        ' One scale for both axes keeps the proportions. For example, a 3840×1080 union in a
        ' 200×48 area gives min(0.052, 0.044) = 0.044, and ox splits the leftover width evenly.
        Dim [scale] = Math.Min(mapArea.Width / u.Width, mapArea.Height / u.Height)
        Dim ox = mapArea.X + CInt((mapArea.Width - u.Width * [scale]) / 2)
        Dim oy = mapArea.Y + CInt((mapArea.Height - u.Height * [scale]) / 2)
        For Each m In mMonitors
            Dim b = m.Bounds
            ' Each edge is taken as an offset from the corner of the UnionOf rectangle, scaled,
            ' then shifted by the centring offset.
            Dim x1 = ox + CInt((b.Left - u.Left) * [scale])
            Dim y1 = oy + CInt((b.Top - u.Top) * [scale])
            Dim x2 = ox + CInt((b.Right - u.Left) * [scale])
            Dim y2 = oy + CInt((b.Bottom - u.Top) * [scale])
            ' Each tile is inset 2 px per side so neighbours show a gap, yet stays at least 12 px
            ' each way so tiny monitors remain clickable; a 1920-wide monitor at scale 0.044 spans
            ' 85 px and becomes 81.
            Dim r = Rectangle.FromLTRB(x1 + 2, y1 + 2,
                                       Math.Max(x1 + 14, x2 - 2),
                                       Math.Max(y1 + 14, y2 - 2))
            mItems.Add(New Item With {.Index = m.Index, .Rect = r,
                                      .Monitor = m})
        Next
    End Sub

    '======================================================================
    '  페인트 / 지오미트리
    '======================================================================
    Private Shared Function AllFontPx(h As Integer) As Single
        ' The label size is 19% of the height, clamped to 9–15 px; a height of 48 gives 9.12.
        Return CSng(Math.Max(9, Math.Min(15, h * 0.19)))
    End Function

    Private Function MakeFont(px As Single, style As FontStyle) As Font
        ' The font is sized in pixels rather than points, with a 6 px floor; the caller owns and
        ' must dispose the returned font.
        Return New Font(Font.FontFamily, Math.Max(6, px), style,
                        GraphicsUnit.Pixel)
    End Function

    Private Function FitFont(text As String, startPx As Single, minPx As Single,
                             style As FontStyle, maxW As Integer,
                             maxH As Integer) As Font
        ' Tries sizes one pixel apart, from startPx down to minPx, and returns the first that fits
        ' maxW × maxH on one line, disposing each rejected font. It returns Nothing when even
        ' minPx is too big or startPx is below minPx, and every caller checks for that.
        For px = startPx To minPx Step -1
            Dim f = MakeFont(px, style)
            Dim sz = TextRenderer.MeasureText(text, f, Size.Empty,
                TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
            If sz.Width <= maxW AndAlso sz.Height <= maxH Then Return f
            f.Dispose()
        Next
        Return Nothing
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(ColPanel)
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The divider needs the all-screens tile plus at least one monitor tile. It sits halfway
        ' between that tile's right edge and the leftmost monitor tile, so 169 and 217 give 193.
        If mItems.Count >= 2 Then
            Dim a1 = mItems(0).Rect, lc = Integer.MaxValue
            For i = 1 To mItems.Count - 1
                lc = Math.Min(lc, mItems(i).Rect.Left)
            Next
            Dim mx = (a1.Right + lc) \ 2
            Using p As New Pen(If(Dark,
                Color.FromArgb(45, 52, 64), Color.FromArgb(222, 226, 231)))
                g.DrawLine(p, mx, a1.Top + 10, mx, a1.Bottom - 10)
            End Using
        End If
        ' Tiles are drawn in list order and HitTest walks that list backwards, so the tile drawn
        ' on top is the one that takes the click.
        For Each it In mItems
            DrawItem(g, it)
        Next
    End Sub

    Private Sub DrawItem(g As Graphics, it As Item)
        ' Selection and hover are matched by index, so the all-screens tile uses AllIndex on both
        ' sides.
        Dim sel = (it.Index = mSelected)
        Dim hot = (it.Index = mHover)
        Dim back = If(sel,
            If(hot, ColSelHover, ColSelBack),
            If(hot, ColHover,
                   If(Dark, Color.FromArgb(40, 46, 57), Color.White)))
        Dim bord = If(sel, ColAccent, If(hot, ColHoverBorder, ColBorder))

        Dim r = it.Rect
        ' The corner radius is at most 7 and at most a quarter of the shorter side; a 20×14 tile
        ' gets 3.5, so opposite arcs never overlap.
        Dim rad = Math.Min(7.0F, Math.Min(r.Width, r.Height) / 4.0F)
        ' A faint shape one pixel lower is filled first; the face drawn next covers all of it
        ' except its bottom edge, which reads as a shadow.
        Using path = RoundRect(New RectangleF(r.X + 0.5F, r.Y + 1.5F, r.Width - 1.0F,
                                              r.Height - 1.0F), rad)
            Using sh As New SolidBrush(Color.FromArgb(20, 0, 0, 0))
                g.FillPath(sh, path)
            End Using
        End Using
        Using path = RoundRect(New RectangleF(r.X + 0.5F, r.Y + 0.5F, r.Width - 2.0F,
                                              r.Height - 2.0F), rad)
            Using b As New SolidBrush(back)
                g.FillPath(b, path)
            End Using
            ' Selected tiles get a thicker accent border, 2 px against 1.2 px.
            Using p As New Pen(bord, If(sel, 2.0F, 1.2F))
                g.DrawPath(p, path)
            End Using
        End Using

        '선택됨 = 오른쪽 위 체크 배지 (파란 원 + 흰 체크)
        If sel AndAlso r.Width >= 34 AndAlso r.Height >= 26 Then
            ' The check badge is a 13 px circle set 5 px in from the top-right corner, and the
            ' check points are placed relative to it; the size test above skips the badge on small
            ' tiles.
            Const bd As Single = 13
            Dim bx = r.Right - bd - 5
            Dim by = r.Y + 5
            Using bg As New SolidBrush(ColAccent)
                g.FillEllipse(bg, bx, by, bd, bd)
            End Using
            Using cp As New Pen(Color.White, 1.8F)
                cp.StartCap = LineCap.Round : cp.EndCap = LineCap.Round
                cp.LineJoin = LineJoin.Round
                g.DrawLines(cp, {New PointF(bx + 3.3F, by + 6.8F),
                                 New PointF(bx + 5.7F, by + 9.2F),
                                 New PointF(bx + 9.8F, by + 4.3F)})
            End Using
        End If

        ' Labels use the tile shrunk by 6 px at the sides and 5 px at the top and bottom; if
        ' either side ends up under 6 px, no text is drawn.
        Dim inner = Rectangle.Inflate(r, -6, -5)
        If inner.Width < 6 OrElse inner.Height < 6 Then Return

        If it.Index = AllIndex Then
            ' Each of the two lines may use at most half the inner height; a line whose font can't
            ' fit is left out, and its height counts as 0.
            Dim top = inner.Height \ 2
            Dim px = AllFontPx(r.Height)
            Using f1 = FitFont(AllTopText(), px, 7, FontStyle.Bold, inner.Width,
                               top),
                  f2 = FitFont("전체 화면 보기", px, 7, FontStyle.Regular,
                               inner.Width, top)
                Dim a = If(f1 IsNot Nothing,
                    TextRenderer.MeasureText(AllTopText(), f1, Size.Empty,
                                             TextFormatFlags.NoPadding).Height, 0)
                Dim b = If(f2 IsNot Nothing,
                    TextRenderer.MeasureText("전체 화면 보기", f2, Size.Empty,
                                             TextFormatFlags.NoPadding).Height, 0)
                ' The gap between lines is 6% of the inner height, at least 2 px, and is used only
                ' when both lines are shown; an inner height of 38 gives 2.
                Dim g2 = If(a > 0 AndAlso b > 0,
                    Math.Max(2, CInt(inner.Height * 0.06)), 0)
                ' Centres the block of both lines plus the gap vertically in the inner area.
                Dim y0 = inner.Y + (inner.Height - a - b - g2) \ 2
                Dim fl = TextFormatFlags.HorizontalCenter Or
                         TextFormatFlags.SingleLine Or
                         TextFormatFlags.NoPadding
                If f1 IsNot Nothing Then
                    TextRenderer.DrawText(g, AllTopText(), f1,
                        New Rectangle(inner.X, y0, inner.Width, a),
                        If(sel, ColAccent, ColText), fl)
                End If
                If f2 IsNot Nothing Then
                    TextRenderer.DrawText(g, "전체 화면 보기", f2,
                        New Rectangle(inner.X, y0 + a + g2, inner.Width, b),
                        ColSubText, fl)
                End If
            End Using
            Return
        End If

        Dim mon = it.Monitor
        Dim num = mon.Number.ToString()
        ' The number's size follows the smaller of half the inner height and 45% of the inner
        ' width, clamped to 10–24 px; a 40×30 inner area gives min(15, 18) = 15.
        Dim numPx = CSng(Math.Max(10, Math.Min(24,
                                               Math.Min(inner.Height * 0.5, inner.Width * 0.45))))
        Const sub1 = "이 화면만 보기"
        Using nf = FitFont(num, numPx, 8, FontStyle.Bold, inner.Width, inner.Height)
            ' If even an 8 px number won't fit, the tile gets no text at all.
            If nf Is Nothing Then Return
            Dim nsz = TextRenderer.MeasureText(num, nf, Size.Empty,
                                               TextFormatFlags.NoPadding)
            Dim fl = TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine
            TextRenderer.DrawText(g, num, nf,
                                  New Rectangle(inner.X, inner.Y, nsz.Width + 2,
                                                nsz.Height),
                                  If(sel, ColAccent, ColText), fl)
            '주 모니터 "(주)": 번호의 베이스라인에 작게 — 옆이 좁으면 생략
            Dim [rem] = inner.Height - nsz.Height - 1
            ' [rem] is the height left under the number for the subtitle; both the primary mark
            ' and the subtitle start from 15% of the tile height, clamped to 8–12 px.
            Dim subPx = CSng(Math.Max(8, Math.Min(12, r.Height * 0.15)))
            If mon.Primary Then
                ' The primary mark must fit in the width beside the number and be no taller than
                ' the number; otherwise it is dropped.
                Using mf = FitFont("(주)", subPx, 7, FontStyle.Regular,
                                   inner.Width - nsz.Width - 3,
                                   nsz.Height)
                    If mf IsNot Nothing Then
                        Dim msz = TextRenderer.MeasureText("(주)", mf, Size.Empty,
                                                           TextFormatFlags.NoPadding)
                        ' Bottom-aligns the mark with the number, then lifts it by an eighth of
                        ' the number's height (at least 1 px) so it sits near the baseline.
                        Dim sby = inner.Y + nsz.Height - msz.Height -
                                  Math.Max(1, nsz.Height \ 8)
                        TextRenderer.DrawText(g, "(주)", mf,
                            New Rectangle(inner.X + nsz.Width + 3, sby,
                                          msz.Width + 2, msz.Height),
                            ColSubText, fl)
                    End If
                End Using
            End If
            ' If fewer than 7 px remain under the number, the subtitle is skipped.
            If [rem] < 7 Then Return
            Using sf = FitFont(sub1, subPx, 7, FontStyle.Regular, inner.Width,
                               [rem])
                If sf Is Nothing Then Return
                Dim ssz = TextRenderer.MeasureText(sub1, sf, Size.Empty,
                                                   TextFormatFlags.NoPadding)
                ' The subtitle starts 1 px below the number and spans the full inner width.
                TextRenderer.DrawText(g, sub1, sf,
                                      New Rectangle(inner.X, inner.Y + nsz.Height + 1,
                                                    inner.Width, ssz.Height),
                                      If(sel, ColSubText, ColSubText), fl)
            End Using
        End Using
    End Sub

    Private Shared Function RoundRect(r As RectangleF,
                                      rad As Single) As GraphicsPath
        Dim p As New GraphicsPath()
        ' The arc diameter is twice the radius, at least 1; four quarter arcs run clockwise from
        ' the top-left, and CloseFigure joins them with the straight edges.
        Dim d = Math.Max(1.0F, rad * 2)
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    Private Function HitTest(pt As Point) As Integer
        ' Walks from the last tile back, matching the draw order so the topmost tile wins; a point
        ' in the padding or the gap returns NoItem.
        For i = mItems.Count - 1 To 0 Step -1
            If mItems(i).Rect.Contains(pt) Then Return mItems(i).Index
        Next
        Return NoItem
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim h = HitTest(e.Location)
        ' Cursor, tooltip and repaint change only when the hovered tile changes, so moving within
        ' a tile does no work.
        If h = mHover Then Return
        mHover = h
        ' The cursor is an arrow outside the tiles and a hand over any tile.
        Cursor = If(h = NoItem, Cursors.Default, Cursors.Hand)
        RefreshTip(False)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        ' Leaving clears hover so no tile stays highlighted, and the tooltip is hidden.
        If mHover <> NoItem Then
            mHover = NoItem
            RefreshTip(False)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        If e.Button <> MouseButtons.Left Then Return
        Dim h = HitTest(e.Location)
        ' Clicks outside the tiles, or before a viewer is assigned, do nothing.
        If h = NoItem OrElse mViewer Is Nothing Then Return
        If h = mSelected Then
            '같은 항목을 다시 누르면 실제크기(1:1) 토글
            mActual = Not mActual
        Else
            ' The viewer is told first, then the local selection is set, so the repaint shows the
            ' new tile without waiting for Reload; a newly picked tile always starts fitted.
            mViewer.SelectMonitor(h)
            mSelected = h
            mActual = False
        End If
        RefreshTip(True)
        Invalidate()
        ' Raised on every accepted click with the new fitted or 1:1 state, so the viewer can
        ' refit.
        RaiseEvent FitRequested(Me, mActual)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(e As MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)
        ' A fast second click arrives as a double-click rather than a click, so it is passed on to
        ' give the same select-or-toggle result.
        OnMouseClick(e)  '빠른 두 번 클릭도 같은 토글 동작
    End Sub

    Private Function TipFor(index As Integer) As String
        If index = NoItem Then Return ""
        ' On the selected tile, the tip describes what the next click will do, which depends on
        ' mActual.
        If index = mSelected Then
            Return If(mActual, "다시 누르면 화면 비율에 맞춰 봅니다",
                               "다시 누르면 실제 크기로 봅니다")
        End If
        If index = AllIndex Then
            ' The all-screens tip shows the width and height of the UnionOf rectangle.
            Dim u = MonitorInfo.UnionOf(mMonitors)
            Return "모든 모니터를 한 화면에 비율 맞춰 봅니다(" &
                   u.Width & "×" & u.Height & ")"
        End If
        ' Other tiles are found by Index; an index no longer in mMonitors yields empty text, which
        ' hides the tip.
        For Each m In mMonitors
            If m.Index = index Then
                Return m.Number & "번 모니터(" & m.Bounds.Width & "×" &
                       m.Bounds.Height & ")만 화면 비율에 맞춰 봅니다"
            End If
        Next
        Return ""
    End Function

    Private Sub RefreshTip(force As Boolean)
        Dim t = TipFor(mHover)
        ' Without force, the tooltip is reset only when its text changes; callers force it after a
        ' select, toggle or reload, when the same hovered tile may need new text.
        If Not force AndAlso t = mTipText Then Return
        mTipText = t
        ' Empty text hides any tip that is showing and removes it from the control.
        If t = "" Then
            mTip.Hide(Me)
            mTip.SetToolTip(Me, Nothing)
        Else
            mTip.SetToolTip(Me, t)
        End If
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Tile rectangles are derived from the client size, so they are rebuilt before the
        ' repaint.
        ArrangeItems()
        Invalidate()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ' Label widths are measured with the control's font, so the all-screens tile width has to
        ' be recomputed.
        ArrangeItems()
        Invalidate()
    End Sub

    Private Class Item
        ''' <summary>
        ''' AllIndex for the all-screens tile, otherwise the monitor's Index; selection, hover and
        ''' clicks all use this value.
        ''' </summary>
        Public Index As Integer
        '칸 전체(여기에서 클릭 판정)
        Public Rect As Rectangle
        Public Monitor As MonitorInfo  '전체 칸에서는 Nothing
    End Class
End Class

End Namespace
