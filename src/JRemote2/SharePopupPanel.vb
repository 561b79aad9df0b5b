' Draws a fixed three-row drop-down panel whose rows are control mode, view-only mode and stop,
' and reports left clicks through RowClicked with the row index. The constructor builds the rows
' and calls DoLayout, which measures the text and sets each row's Bounds and the control's own
' Size. The host calls SetState to mark the in-use row and to enable or disable the stop row.
' Mouse handlers track the hovered row through HitRow, and OnPaint reads mHover, mActive and each
' row's Enabled flag to pick fills, colours and badges. The control owns its three fonts and
' releases them in Dispose.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace JRemote2
''' <summary>
''' '보여주기 시작' 드롭다운 안에 그려지는 패널.
''' 화면 아이콘이 달린 행에 제목·설명·색조 원형 아이콘이 있어 단순 메뉴보다
''' 풍부하고 깔끔하게 보이며, 마우스가 올라가면 행이 은은하게 밝아집니다.
''' </summary>
Friend Class SharePopupPanel
    Inherits Control

    ''' <summary>
    ''' One drop-down row. Bounds is set only by DoLayout and is used both for painting and for hit
    ''' testing.
    ''' </summary>
    Private Class Row
        Public Title As String
        Public Desc As String
        Public Kind As Integer          '0=제어모드, 1=보기모드, 2=중단
        Public Accent As Color
        Public Tint As Color
        Public Bounds As Rectangle
        Public Enabled As Boolean = True
    End Class

    ''' <summary>
    ''' Raised on a left mouse-up over an enabled row, with the row's position in mRows (0 to 2).
    ''' </summary>
    Public Event RowClicked(ByVal index As Integer)

    Private ReadOnly mRows As New List(Of Row)()
    Private ReadOnly mTitleFont As Font
    Private ReadOnly mDescFont As Font
    Private ReadOnly mBadgeFont As Font
    ''' <summary>
    ''' Index of the row under the mouse, or -1 when no enabled row is under it.
    ''' </summary>
    Private mHover As Integer = -1
    ''' <summary>
    ''' Index of the row drawn as in use, set only through SetState; -1 marks no row.
    ''' </summary>
    Private mActive As Integer = -1

    Private Const PadX As Integer = 8
    Private Const PadY As Integer = 8
    Private Const RowH As Integer = 60
    Private Const IconD As Integer = 36
    ''' <summary>
    ''' Extra vertical gap above the third row, where OnPaint draws the separator line.
    ''' </summary>
    Private Const SepH As Integer = 13

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        ' The panel is not selectable, so clicking it does not take keyboard focus.
        SetStyle(ControlStyles.Selectable, False)
        BackColor = Color.White
        mTitleFont = New Font("맑은 고딕", 10.5!, FontStyle.Bold)
        mDescFont = New Font("맑은 고딕", 9.0!, FontStyle.Regular)
        mBadgeFont = New Font("맑은 고딕", 8.0!, FontStyle.Bold)

        mRows.Add(New Row With {.Kind = 0, .Title = "제어모드로 내 화면 보여주기", .Desc = "상대가 내 컴퓨터 마우스 조작이 가능합니다.",
                                .Accent = Color.FromArgb(37, 117, 220), .Tint = Color.FromArgb(228, 239, 253)})
        mRows.Add(New Row With {.Kind = 1, .Title = "보기모드로 내 화면 보여주기", .Desc = "상대가 내 컴퓨터 화면만 봅니다. (조작은 불가)",
                                .Accent = Color.FromArgb(28, 150, 90), .Tint = Color.FromArgb(226, 245, 234)})
        mRows.Add(New Row With {.Kind = 2, .Title = "보여주기 중단", .Desc = "보여주기가 즉시 중단됩니다.",
                                .Accent = Color.FromArgb(214, 48, 49), .Tint = Color.FromArgb(253, 233, 233)})
        ' Layout must run after the rows are added, because it measures their text to size the
        ' control.
        DoLayout()
    End Sub

    ''' <summary>
    ''' Row 2 is the stop row, so stopping can only be clicked while sharing is on. The hover is
    ''' reset because a row under the cursor may have just become disabled.
    ''' </summary>
    Public Sub SetState(ByVal active As Integer, ByVal sharing As Boolean)
        mActive = active
        mRows(2).Enabled = sharing
        mHover = -1
        Cursor = Cursors.Default
        Invalidate()
    End Sub

    ''' <summary>
    ''' Width is the widest of each title plus its badge room and each description, wrapped in fixed
    ''' icon and padding spaces. For a widest text of 250, totalW = 8+12+36+14+250+18+8 = 346. Rows
    ''' then sit at y 8, 68 and 141 (13 extra before the third row), and the height is 201+8 = 209.
    ''' </summary>
    Private Sub DoLayout()
        Dim textW As Integer = 0
        For Each r As Row In mRows
            Dim w As Integer = TextRenderer.MeasureText(r.Title, mTitleFont).Width
            If r.Kind = 2 Then w += 44 Else w += 58   '(ESC 배지 / 사용중 배지)
            textW = Math.Max(textW, Math.Max(w, TextRenderer.MeasureText(r.Desc, mDescFont).Width))
        Next
        Dim totalW As Integer = PadX + 12 + IconD + 14 + textW + 18 + PadX

        Dim y As Integer = PadY
        For i As Integer = 0 To mRows.Count - 1
            If i = 2 Then y += SepH
            mRows(i).Bounds = New Rectangle(PadX, y, totalW - PadX * 2, RowH)
            y += RowH
        Next
        Size = New Size(totalW, y + PadY)
    End Sub

    ''' <summary>
    ''' Disabled rows are skipped, so they never get the hover look, the hand cursor or a click.
    ''' </summary>
    Private Function HitRow(ByVal pt As Point) As Integer
        For i As Integer = 0 To mRows.Count - 1
            If mRows(i).Bounds.Contains(pt) AndAlso mRows(i).Enabled Then Return i
        Next
        Return -1
    End Function

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim h As Integer = HitRow(e.Location)
        ' The panel only repaints when the hovered row changes, not on every mouse move.
        If h <> mHover Then
            mHover = h
            Cursor = If(h >= 0, Cursors.Hand, Cursors.Default)
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        If mHover <> -1 Then
            mHover = -1
            Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left Then
            Dim h As Integer = HitRow(e.Location)
            If h >= 0 Then RaiseEvent RowClicked(h)
        End If
    End Sub

    ''' <summary>
    ''' Builds a rounded rectangle by adding one quarter arc at each corner, clockwise from the top
    ''' left. rad must not exceed half the width or height, or the arcs overlap.
    ''' </summary>
    Private Shared Function RoundRect(ByVal r As RectangleF, ByVal rad As Single) As GraphicsPath
        Dim p As New GraphicsPath()
        Dim d As Single = rad * 2
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        g.Clear(BackColor)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit

        '보기모드/중단 사이 구분선
        Dim sepY As Integer = mRows(2).Bounds.Top - SepH \ 2 - 1
        Using pen As New Pen(Color.FromArgb(232, 234, 238))
            g.DrawLine(pen, 20, sepY, Width - PadX - 12, sepY)
        End Using

        For i As Integer = 0 To mRows.Count - 1
            Dim row As Row = mRows(i)
            Dim b As Rectangle = row.Bounds
            Dim isActive As Boolean = (i = mActive)

            '행 배경(호버/사용중)
            If i = mHover OrElse isActive Then
                Dim fill As Color = If(i = mHover, Color.FromArgb(242, 246, 252), Color.FromArgb(247, 249, 253))
                Using path As GraphicsPath = RoundRect(New RectangleF(b.X + 0.5F, b.Y + 1.5F, b.Width - 1, b.Height - 3), 8)
                    Using br As New SolidBrush(fill)
                        g.FillPath(br, path)
                    End Using
                    If i = mHover Then
                        Using pen As New Pen(Color.FromArgb(214, 226, 242))
                            g.DrawPath(pen, path)
                        End Using
                    End If
                End Using
                If isActive Then   '사용중 강조 막대
                    Using pathEdge As GraphicsPath = RoundRect(New RectangleF(b.X + 3, b.Y + 14, 4, b.Height - 28), 2)
                        Using br As New SolidBrush(row.Accent)
                            g.FillPath(br, pathEdge)
                        End Using
                    End Using
                End If
            End If

            ' Disabled rows swap the accent and tint colours for greys, so the stop icon looks
            ' inactive.
            Dim accent As Color = If(row.Enabled, row.Accent, Color.FromArgb(190, 194, 200))
            Dim tint As Color = If(row.Enabled, row.Tint, Color.FromArgb(240, 241, 243))

            '원형 아이콘
            Dim ic As New Rectangle(b.X + 12, b.Y + (b.Height - IconD) \ 2, IconD, IconD)
            Using br As New SolidBrush(tint)
                g.FillEllipse(br, ic)
            End Using
            DrawIcon(g, row.Kind, ic, accent)

            '제목 / 설명
            Dim tx As Integer = ic.Right + 14
            Dim titleColor As Color = If(row.Enabled, Color.FromArgb(30, 34, 40), Color.FromArgb(170, 174, 180))
            Dim descColor As Color = If(row.Enabled, Color.FromArgb(110, 117, 126), Color.FromArgb(185, 189, 195))
            Dim ts As Size = TextRenderer.MeasureText(row.Title, mTitleFont)
            Dim ds As Size = TextRenderer.MeasureText(row.Desc, mDescFont)
            ' Centres the title and description as a block, and the +2 allows for the description
            ' being pulled up 2px under the title. With a title height of 19 and a description
            ' height of 15 in a 60px row, topY = (60-19-15+2)\2 = 14.
            Dim topY As Integer = b.Y + (b.Height - ts.Height - ds.Height + 2) \ 2
            TextRenderer.DrawText(g, row.Title, mTitleFont, New Point(tx, topY), titleColor,
                                  TextFormatFlags.NoPadding)
            TextRenderer.DrawText(g, row.Desc, mDescFont, New Point(tx, topY + ts.Height - 2), descColor,
                                  TextFormatFlags.NoPadding)

            '제목 끝 배지(ESC / 사용 중)
            Dim badgeX As Integer = tx + TextRenderer.MeasureText(row.Title, mTitleFont, Size.Empty,
                                                                  TextFormatFlags.NoPadding).Width + 8
            Dim badgeY As Integer = topY + 2
            ' The stop row always shows the ESC badge, whatever its state. Only the other rows can
            ' show the in-use badge.
            If row.Kind = 2 Then
                DrawBadge(g, "ESC", badgeX, badgeY,
                          If(row.Enabled, Color.FromArgb(90, 96, 105), Color.FromArgb(185, 189, 195)),
                          Color.FromArgb(246, 247, 249),
                          If(row.Enabled, Color.FromArgb(200, 204, 211), Color.FromArgb(225, 227, 230)))
            ElseIf isActive Then
                DrawBadge(g, "사용 중", badgeX, badgeY, Color.White, row.Accent, row.Accent)
            End If
        Next
    End Sub

    '배지(필) 그리기: 배경색이 있는 둥근 사각형 + 글씨
    Private Sub DrawBadge(ByVal g As Graphics, ByVal text As String, ByVal x As Integer, ByVal y As Integer,
                          ByVal fore As Color, ByVal back As Color, ByVal border As Color)
        ' The pill is the text size plus 12 wide and 4 tall. The text is inset by 6 and 2 so it
        ' sits centred, and back is passed so ClearType blends against the pill colour.
        Dim ts As Size = TextRenderer.MeasureText(text, mBadgeFont, Size.Empty, TextFormatFlags.NoPadding)
        Using path As GraphicsPath = RoundRect(New RectangleF(x, y, ts.Width + 12, ts.Height + 4), 4)
            Using br As New SolidBrush(back)
                g.FillPath(br, path)
            End Using
            Using pen As New Pen(border)
                g.DrawPath(pen, path)
            End Using
        End Using
        TextRenderer.DrawText(g, text, mBadgeFont, New Point(x + 6, y + 2), fore, back, TextFormatFlags.NoPadding)
    End Sub

    '색조 원 안의 작은 글리프 그리기(아이콘 배경은 호출자가 먼저 채움)
    Private Shared Sub DrawIcon(ByVal g As Graphics, ByVal kind As Integer, ByVal ic As Rectangle,
                                ByVal c As Color)
        ' Glyph points are offsets from the centre of the 36px circle, so the icon follows the
        ' circle wherever the row is placed.
        Dim cx As Single = ic.X + ic.Width / 2.0F
        Dim cy As Single = ic.Y + ic.Height / 2.0F
        Select Case kind
            Case 0   '화살표 포인터(제어)
                Dim arrow As PointF() = New PointF() {
                    New PointF(cx - 5, cy - 9), New PointF(cx - 5, cy + 7), New PointF(cx - 1, cy + 3),
                    New PointF(cx + 2, cy + 10), New PointF(cx + 5, cy + 8.5F), New PointF(cx + 2, cy + 2),
                    New PointF(cx + 7, cy + 2)}
                Using br As New SolidBrush(c)
                    g.FillPolygon(br, arrow)
                End Using
            Case 1   '눈(보기)
                Using pen As New Pen(c, 2)
                    Using path As New GraphicsPath()
                        ' Two Bezier curves meeting at cx±10 form an eye outline, and a filled 7px
                        ' pupil is drawn over it.
                        path.AddBezier(cx - 10, cy, cx - 5, cy - 7.5F, cx + 5, cy - 7.5F, cx + 10, cy)
                        path.AddBezier(cx + 10, cy, cx + 5, cy + 7.5F, cx - 5, cy + 7.5F, cx - 10, cy)
                        path.CloseFigure()
                        g.DrawPath(pen, path)
                    End Using
                End Using
                Using br As New SolidBrush(c)
                    g.FillEllipse(br, cx - 3.5F, cy - 3.5F, 7, 7)
                End Using
            Case Else   '정지(사각형) 버튼
                Using path As GraphicsPath = RoundRect(New RectangleF(cx - 6.5F, cy - 6.5F, 13, 13), 3)
                    Using br As New SolidBrush(c)
                        g.FillPath(br, path)
                    End Using
                End Using
        End Select
    End Sub

    ''' <summary>
    ''' The fonts are created in the constructor and owned by this control, so they are released
    ''' only on a disposing call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            mTitleFont.Dispose()
            mDescFont.Dispose()
            mBadgeFont.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
