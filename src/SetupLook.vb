' Restyles two existing forms at runtime: it finds their designer controls, moves and resizes
' them, and attaches Paint handlers that draw rounded shapes over them. The read-only colour
' fields are the palette that every painter reads, and RoundRect builds the rounded outline they
' all fill and stroke. MakeRoundButton keeps each button's hover and press state in a BtnState
' object that its event lambdas and PaintButton share, while WrapInput moves a TextBox into a new
' Panel that draws the border. LayoutConfirm and PolishRequestForm each derive a scale from the
' form's DpiX, suspend layout, place controls top to bottom with a running y, and end by setting
' ClientSize from the last position.
Imports System.Drawing.Drawing2D

''' <summary>
''' 설치지원 조사 창(frmConfirm)과 원격 요청 창(frmRServer)의 "일반 사용자용" UI.
''' 기존 코드 파일은 건드리지 않고, 여기서 런타임에 컨트롤을 찾아 손질한다(폼 디자이너 비파괴).
''' </summary>
Friend Module SetupLook
    ''' <summary>
    ''' Module-level palette shared by all the Paint handlers below; HeadTop and Accent hold the
    ''' same value, so the header top and accent elements match.
    ''' </summary>
    Friend ReadOnly HeadTop As Color = Color.FromArgb(37, 99, 235)
    Friend ReadOnly HeadBottom As Color = Color.FromArgb(30, 64, 175)
    Friend ReadOnly Ink As Color = Color.FromArgb(17, 24, 39)
    Friend ReadOnly Muted As Color = Color.FromArgb(107, 114, 128)
    Friend ReadOnly Line As Color = Color.FromArgb(209, 213, 219)
    Friend ReadOnly Soft As Color = Color.FromArgb(248, 250, 252)
    Friend ReadOnly Accent As Color = Color.FromArgb(37, 99, 235)
    Friend ReadOnly WarnBack As Color = Color.FromArgb(254, 242, 242)
    Friend ReadOnly WarnLine As Color = Color.FromArgb(252, 165, 165)
    Friend ReadOnly WarnInk As Color = Color.FromArgb(185, 28, 28)

    ''' <summary>
    ''' The corner diameter d is twice the radius, capped at the shorter side and floored at 1, so
    ''' the four arcs never overlap. For example, radius 10 on a 100x30 rectangle gives d = 20, but
    ''' radius 20 gives d = 30 and turns the short ends into full semicircles. The arcs run
    ''' clockwise from the top-left corner, and the caller must dispose the returned path.
    ''' </summary>
    Friend Function RoundRect(r As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath
        Dim d As Single = Math.Max(1.0F, Math.Min(radius * 2, Math.Min(r.Width, r.Height)))
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Blends each channel linearly, so t = 0 returns a and t = 1 returns b. For example, red 0 to
    ''' 200 at t = 0.5 gives 100. Alpha is not carried over, so the result is opaque.
    ''' </summary>
    Private Function Blend(a As Color, b As Color, t As Single) As Color
        Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function

    ' 둥근 버튼
    Private Enum BtnKind
        Primary
        Normal
        Link
    End Enum

    ''' <summary>
    ''' One instance exists per styled button and is captured by reference in all of that button's
    ''' lambdas, so the mouse handlers' changes are what PaintButton sees on the next repaint.
    ''' </summary>
    Private Class BtnState
        Public Kind As BtnKind
        Public Hover As Boolean
        Public Down As Boolean
    End Class

    ''' <summary>
    ''' A Nothing button is skipped. The flat style with zero border keeps the stock frame minimal
    ''' because the Paint handler draws over the whole face. Handlers are only added here, so each
    ''' call attaches another full set to the button.
    ''' </summary>
    Private Sub MakeRoundButton(b As Button, kind As BtnKind, Optional fontSize As Single = 10.0F)
        If b Is Nothing Then Exit Sub
        Dim st As New BtnState With {.Kind = kind}
        b.Font = UiFont(fontSize, If(kind = BtnKind.Primary, FontStyle.Bold, FontStyle.Regular))
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 0
        b.UseVisualStyleBackColor = False
        b.Cursor = Cursors.Hand
        AddHandler b.MouseEnter, Sub()
                                     st.Hover = True
                                     b.Invalidate()
                                 End Sub
        ' Leaving also clears Down, so a press dragged off the button is not left drawn in its
        ' pressed colour.
        AddHandler b.MouseLeave, Sub()
                                     st.Hover = False
                                     st.Down = False
                                     b.Invalidate()
                                 End Sub
        AddHandler b.MouseDown, Sub()
                                    st.Down = True
                                    b.Invalidate()
                                End Sub
        AddHandler b.MouseUp, Sub()
                                  st.Down = False
                                  b.Invalidate()
                              End Sub
        ' Focus changes only trigger a repaint; PaintButton reads b.Focused itself to decide on
        ' the focus ring.
        AddHandler b.GotFocus, Sub() b.Invalidate()
        AddHandler b.LostFocus, Sub() b.Invalidate()
        AddHandler b.Paint, Sub(s, e) PaintButton(b, st, e.Graphics)
    End Sub

    ''' <summary>
    ''' Clearing to the parent's BackColor makes the area outside the rounded outline blend into the
    ''' container; with no parent it falls back to SystemColors.Control.
    ''' </summary>
    Private Sub PaintButton(b As Button, st As BtnState, g As Graphics)
        Dim pbg As Color = If(b.Parent IsNot Nothing, b.Parent.BackColor, SystemColors.Control)
        g.Clear(pbg)
        g.SmoothingMode = SmoothingMode.AntiAlias

        ' The half-pixel inset puts a 1-pixel stroke on pixel centres inside the control bounds.
        ' The corner radius is 22% of the height, so a 42-pixel button gets about 9.2.
        Dim r As New RectangleF(0.5F, 0.5F, b.Width - 1.5F, b.Height - 1.5F)
        Dim cr As Single = b.Height * 0.22F
        Dim fill As Color, border As Color, textInk As Color
        ' Down takes priority over Hover, which takes priority over the idle colour. For Primary,
        ' a disabled button overrides all three with a pale fill. An idle Link fills with the
        ' parent colour, so it looks like bare text until hovered.
        Select Case st.Kind
            Case BtnKind.Primary
                fill = If(st.Down, HeadBottom, If(st.Hover, Color.FromArgb(29, 78, 216), Accent))
                border = fill
                textInk = Color.White
                If Not b.Enabled Then
                    fill = Color.FromArgb(191, 207, 245)
                    border = fill
                    textInk = Color.White
                End If
            Case BtnKind.Link
                fill = If(st.Down, Color.FromArgb(219, 234, 254), If(st.Hover, Color.FromArgb(239, 246, 255), pbg))
                border = fill
                textInk = If(b.Enabled, Accent, Muted)
            Case Else
                fill = If(st.Down, Color.FromArgb(229, 231, 235), If(st.Hover, Color.FromArgb(243, 244, 246), Color.White))
                border = If(st.Hover, Color.FromArgb(156, 163, 175), Line)
                textInk = If(b.Enabled, Ink, Color.FromArgb(170, 175, 182))
        End Select

        Using path = RoundRect(r, cr), bg As New SolidBrush(fill), pen As New Pen(border)
            g.FillPath(bg, path)
            g.DrawPath(pen, path)
        End Using

        ' 키보드 포커스 표시 (Primary는 채움색 자체가 포커스)
        If b.Focused AndAlso st.Kind <> BtnKind.Primary Then
            ' The ring sits 2 pixels inside the border, and its radius is reduced by 2 so it
            ' follows the outer curve.
            Using path = RoundRect(New RectangleF(2.5F, 2.5F, b.Width - 5.5F, b.Height - 5.5F), cr - 2), pen As New Pen(Color.FromArgb(147, 197, 253))
                g.DrawPath(pen, path)
            End Using
        End If

        g.SmoothingMode = SmoothingMode.Default
        ' NoPrefix shows '&' literally instead of as a mnemonic underline, and SingleLine keeps
        ' long captions on one centred line.
        TextRenderer.DrawText(g, b.Text, b.Font, New Rectangle(0, 0, b.Width, b.Height), textInk, TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
    End Sub

    ' 둥근 입력칸 (다단 텍스트박스는 WrapInput 으로 감싼다)
    ' 텍스트박스 자체를 테두리 없는 속으로 두고, 부모 패널이 둥근 테두리(포커스 강조 포함)를 그린다.
    Private Function WrapInput(t As TextBox, bounds As Rectangle, s As Single) As Panel
        ' t.Parent must already be set, because it is dereferenced here. The panel copies its
        ' colour so the corners outside the rounded border match the surroundings. The panel is
        ' added to the host first, and adding the TextBox to the panel then moves it out of its
        ' old parent.
        Dim pnl As New Panel With {.Bounds = bounds, .BackColor = t.Parent.BackColor}
        Dim host As Control = t.Parent
        Dim pad As Integer = CInt(10 * s)
        t.BorderStyle = BorderStyle.None
        t.BackColor = Color.White
        t.Font = UiFont(11, FontStyle.Regular)
        host.Controls.Add(pnl)
        pnl.Controls.Add(t)
        If t.Multiline Then
            ' A multiline box fills the panel with 8 scaled pixels top and bottom and runs 4
            ' pixels wider than the side padding allows, which pushes its edge slightly into the
            ' right padding.
            t.Bounds = New Rectangle(pad, CInt(8 * s), bounds.Width - pad * 2 + CInt(4 * s), bounds.Height - CInt(16 * s))
        Else
            Dim th As Integer = t.PreferredHeight
            ' A single-line box is centred vertically from PreferredHeight. For example, a
            ' 38-pixel panel with a 20-pixel box gives a top of 9.
            t.Bounds = New Rectangle(pad, (bounds.Height - th) \ 2, bounds.Width - pad * 2, th)
        End If
        ' Anchoring on all four sides keeps the inner box sized to the panel if the panel is
        ' resized later.
        t.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right

        ' This local is captured by the focus lambdas and the Paint lambda, so the border reflects
        ' focus on each repaint.
        Dim hasFocus As Boolean = False
        AddHandler t.GotFocus, Sub()
                                   hasFocus = True
                                   pnl.Invalidate()
                               End Sub
        AddHandler t.LostFocus, Sub()
                                    hasFocus = False
                                    pnl.Invalidate()
                                End Sub
        ' Clicks on the padding around the text pass focus to the TextBox, so the whole rounded
        ' box behaves as one input.
        AddHandler pnl.Click, Sub() t.Focus()
        AddHandler pnl.Paint, Sub(o, e)
                                  e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                                  Using path = RoundRect(New RectangleF(0.5F, 0.5F, pnl.Width - 1.5F, pnl.Height - 1.5F), 7 * s)
                                      ' A focused box gets the accent colour with a DPI-scaled 1.6
                                      ' stroke; otherwise a 1-pixel line in the Line colour is
                                      ' drawn.
                                      Using fill As New SolidBrush(Color.White), pen As New Pen(If(hasFocus, Accent, Line), If(hasFocus, 1.6F * s, 1.0F))
                                          e.Graphics.FillPath(fill, path)
                                          e.Graphics.DrawPath(pen, path)
                                      End Using
                                  End Using
                              End Sub
        Return pnl
    End Function

    ''' <summary>
    ''' 설치지원 조사 창을 윈도우 앱답게 다시 배치한다(헤더 브랜드 바, 카드형 섹션, 둥근 버튼).
    ''' 텍스트박스·버튼의 동작·이벤트는 그대로 두고 배치와 모양만 바꾼다.
    ''' </summary>
    Friend Sub LayoutConfirm(f As frmConfirm)
        ' s is the DPI ratio to 96, so 144 DPI gives 1.5, and u(560) becomes 840. Every size below
        ' goes through u.
        Dim s As Single = 1.0F
        Using g As Graphics = f.CreateGraphics()
            s = g.DpiX / 96.0F
        End Using
        Dim u As Func(Of Integer, Integer) = Function(v As Integer) CInt(v * s)

        f.SuspendLayout()
        ' Automatic scaling is turned off because u already scales every value, and scaling again
        ' would enlarge the layout twice.
        f.AutoScaleMode = AutoScaleMode.None
        f.BackColor = Color.White
        f.Font = UiFont(9.5F, FontStyle.Regular)
        f.Text = "엔택스CS 설치지원"

        ' At 96 DPI the client is 560 wide with 32 padding on each side, leaving a content width
        ' of 496.
        Dim ClientW As Integer = u(560)
        Dim pad As Integer = u(32)
        Dim innerW As Integer = ClientW - pad * 2

        ' If the executable's icon cannot be read, ico stays Nothing and the header text starts at
        ' pad instead of after the icon.
        Dim ico As Image = Nothing
        Try
            Using fileIcon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
                If fileIcon IsNot Nothing Then
                    ' The bitmap copy outlives the disposed Icon objects because the header's
                    ' Paint lambda draws it on every repaint.
                    Using bigIcon As New Icon(fileIcon, u(48), u(48))
                        ico = bigIcon.ToBitmap()
                    End Using
                End If
            End Using
        Catch ex As Exception
            ' 실행 파일을 읽지 못하면 아이콘 없이 진행
        End Try

        Dim head As New Panel With {.Bounds = New Rectangle(0, 0, ClientW, u(112))}
        Dim title As String = "엔택스CS 설치지원"
        Dim sub1 As String = "설치가 잘 안 되시나요? 상담원이 원격으로 바로 도와 드립니다." & vbCrLf &
                             "사업자번호와 회사명을 입력하고 [확인]을 눌러 주세요."
        ' Paints a diagonal gradient, then two translucent white circles near the right edge,
        ' partly outside the panel and clipped to it.
        AddHandler head.Paint, Sub(o, e)
                                   Dim g As Graphics = e.Graphics
                                   Using grad As New LinearGradientBrush(head.ClientRectangle, HeadTop, HeadBottom, LinearGradientMode.ForwardDiagonal)
                                       g.FillRectangle(grad, head.ClientRectangle)
                                   End Using
                                   g.SmoothingMode = SmoothingMode.AntiAlias
                                   Using deco As New SolidBrush(Color.FromArgb(22, 255, 255, 255))
                                       g.FillEllipse(deco, head.Width - u(150), -u(70), u(220), u(220))
                                       g.FillEllipse(deco, head.Width - u(60), u(40), u(120), u(120))
                                   End Using
                                   Dim textX As Integer = pad
                                   ' When an icon exists, it sits in a 64-pixel white rounded tile
                                   ' with an 8-pixel inset, and the text shifts right by 80.
                                   If ico IsNot Nothing Then
                                       Dim ibx As New RectangleF(textX, u(24), u(64), u(64))
                                       Using roundIcon = RoundRect(ibx, u(16))
                                           Using pbg As New SolidBrush(Color.White)
                                               g.FillPath(pbg, roundIcon)
                                           End Using
                                       End Using
                                       g.InterpolationMode = InterpolationMode.HighQualityBicubic
                                       g.DrawImage(ico, ibx.X + u(8), ibx.Y + u(8), CSng(u(48)), CSng(u(48)))
                                       textX += u(80)
                                   End If
                                   g.SmoothingMode = SmoothingMode.Default
                                   ' The title is nudged 3 scaled pixels left. The subtitle wraps
                                   ' inside a 48-pixel-high box that ends 16 pixels before the
                                   ' right edge.
                                   TextRenderer.DrawText(g, title, UiFont(17, FontStyle.Bold), New Point(textX - u(3), u(20)), Color.White, TextFormatFlags.NoPrefix)
                                   TextRenderer.DrawText(g, sub1, UiFont(9.5F, FontStyle.Regular), New Rectangle(textX, u(56), head.Width - textX - u(16), u(48)), Color.FromArgb(219, 234, 254), TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
                               End Sub
        f.Controls.Add(head)

        ' Undocking as well as hiding releases any dock space these labels held, so the manual
        ' layout below is not shifted.
        f.Label4.Visible = False
        f.Label4.Dock = DockStyle.None
        f.Label8.Visible = False
        f.Label8.Dock = DockStyle.None

        ' y is the running top edge; each block sets its bounds at y, then advances y by its
        ' height plus a gap.
        Dim y As Integer = head.Bottom + u(20)
        Dim noteTone As Panel = New Panel With {.Bounds = New Rectangle(pad, y, innerW, u(44)), .BackColor = Color.White}
        Dim noteText As String = "방화벽 확인 창이 뜨면 반드시 [허용]을 눌러 주세요. 그래야 원격지원이 됩니다."
        AddHandler noteTone.Paint, Sub(o, e)
                                       Dim g As Graphics = e.Graphics
                                       g.SmoothingMode = SmoothingMode.AntiAlias
                                       Using path = RoundRect(New RectangleF(0.5F, 0.5F, noteTone.Width - 1.5F, noteTone.Height - 1.5F), u(8))
                                           Using pbg As New SolidBrush(WarnBack), pen As New Pen(WarnLine)
                                               g.FillPath(pbg, path)
                                               g.DrawPath(pen, path)
                                           End Using
                                       End Using
                                       ' The badge is vertically centred: (44 - 20) / 2 = 12 at 96
                                       ' DPI.
                                       Dim bang As Integer = u(20)
                                       Dim mid As Integer = (noteTone.Height - bang) \ 2
                                       Using badge As New SolidBrush(WarnInk)
                                           g.FillEllipse(badge, u(14), mid, bang, bang)
                                       End Using
                                       g.SmoothingMode = SmoothingMode.Default
                                       TextRenderer.DrawText(g, "!", UiFont(10, FontStyle.Bold), New Rectangle(u(14), mid, bang, bang), Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                                       ' The message starts at 44, which is past the badge at 14
                                       ' plus its width of 20 plus a 10-pixel gap, and wraps
                                       ' within the remaining width.
                                       TextRenderer.DrawText(g, noteText, UiFont(9.5F, FontStyle.Bold), New Rectangle(u(44), 0, noteTone.Width - u(52), noteTone.Height), WarnInk, TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                                   End Sub
        f.Controls.Add(noteTone)

        y = noteTone.Bottom + u(20)

        Dim fFieldH As Integer = u(38)
        Dim LabelF As Font = UiFont(9.5F, FontStyle.Bold)
        Dim noteF As Font = UiFont(9.0F, FontStyle.Regular)
        ' Labels get a fixed size and BottomLeft alignment, so their text sits just above the
        ' input placed under them.
        Dim addLabel As Action(Of Label, String, Integer) = Sub(l As Label, text As String, top As Integer)
                                                                l.AutoSize = False
                                                                l.Text = text
                                                                l.Font = LabelF
                                                                l.ForeColor = Ink
                                                                l.BackColor = Color.White
                                                                l.TextAlign = ContentAlignment.BottomLeft
                                                                l.Bounds = New Rectangle(pad, top, innerW \ 2, u(22))
                                                            End Sub
        ' Two columns split the content width with a 16-pixel gap: (496 - 16) / 2 = 240 at 96 DPI.
        ' The second label is then moved to pad + 240 + 16 = 288.
        Dim colW As Integer = (innerW - u(16)) \ 2
        addLabel(f.Label1, "사업자번호", y)
        addLabel(f.Label2, "회사명", y)
        f.Label2.Left = pad + colW + u(16)
        y += u(26)
        ' The returned panel is not kept, because WrapInput has already added it to the TextBox's
        ' parent.
        WrapInput(f.txtBiznumber, New Rectangle(pad, y, colW, fFieldH), s)
        WrapInput(f.txtCompanyName, New Rectangle(pad + colW + u(16), y, colW, fFieldH), s)
        y += fFieldH + u(4)
        f.Label5.AutoSize = False
        f.Label5.Text = "귀사의 사업자번호를 정확히 입력해 주세요. (숫자 10자리)"
        f.Label5.Font = noteF
        f.Label5.ForeColor = Muted
        f.Label5.BackColor = Color.White
        f.Label5.TextAlign = ContentAlignment.TopLeft
        f.Label5.Bounds = New Rectangle(pad, y, innerW, u(20))

        y += u(30)
        addLabel(f.Label3, "문의 내용", y)
        MakeRoundButton(f.cmdClearMsg, BtnKind.Link, 9.0F)
        f.cmdClearMsg.Text = "지우기"
        ' The clear button is sized to its text plus 20 and right-aligned to the content edge, on
        ' the same row as its label.
        Dim clearW As Integer = TextRenderer.MeasureText(f.cmdClearMsg.Text, f.cmdClearMsg.Font).Width + u(20)
        f.cmdClearMsg.Bounds = New Rectangle(pad + innerW - clearW, y, clearW, u(24))
        y += u(26)
        ' The message box is 92 pixels high; WrapInput fills it with the multiline TextBox.
        WrapInput(f.txtInitMsg, New Rectangle(pad, y, innerW, u(92)), s)
        y += u(92) + u(4)
        f.Label6.AutoSize = False
        f.Label6.Text = "증상이나 문의 내용을 미리 간단히 적어 주시면 더 빨리 도와 드릴 수 있습니다."
        f.Label6.Font = noteF
        f.Label6.ForeColor = Muted
        f.Label6.BackColor = Color.White
        f.Label6.Bounds = New Rectangle(pad, y, innerW, u(20))

        y += u(36)
        Dim btnH As Integer = u(42)
        MakeRoundButton(f.cmdOK, BtnKind.Primary, 10.5F)
        MakeRoundButton(f.cmdCancel, BtnKind.Normal, 10.0F)
        MakeRoundButton(f.cmdHomepage, BtnKind.Link, 9.5F)
        f.cmdHomepage.Text = "설치 방법 보기 (홈페이지)"
        ' The OK button is at least 120 wide, or its text plus 48. Cancel is at least 96 wide, or
        ' its text plus 40, and sits 8 to the left of OK.
        Dim okW As Integer = Math.Max(u(120), TextRenderer.MeasureText(f.cmdOK.Text, f.cmdOK.Font).Width + u(48))
        Dim canW As Integer = Math.Max(u(96), TextRenderer.MeasureText(f.cmdCancel.Text, f.cmdCancel.Font).Width + u(40))
        Dim hmW As Integer = TextRenderer.MeasureText(f.cmdHomepage.Text, f.cmdHomepage.Font).Width + u(24)
        f.cmdOK.Bounds = New Rectangle(pad + innerW - okW, y, okW, btnH)
        f.cmdCancel.Bounds = New Rectangle(f.cmdOK.Left - u(8) - canW, y, canW, btnH)
        ' The link button starts 8 pixels left of the content edge, which lines its text up with
        ' the labels above despite the button's own padding.
        f.cmdHomepage.Bounds = New Rectangle(pad - u(8), y, hmW, btnH)
        y += btnH + u(22)

        ' The footer spans the whole client width. Its side padding equals pad, so the wrapped
        ' text keeps the same margins as the content.
        f.Label7.Dock = DockStyle.None
        f.Label7.AutoSize = False
        f.Label7.Text = "엔택스CS 설치 지원 전용 창구입니다. 상담원이 다른 지원 중이면 조금 늦어질 수 있으니 양해 부탁드립니다."
        f.Label7.Font = UiFont(8.5F, FontStyle.Regular)
        f.Label7.ForeColor = Muted
        f.Label7.BackColor = Soft
        f.Label7.Padding = New Windows.Forms.Padding(pad, 0, pad, 0)
        f.Label7.TextAlign = ContentAlignment.MiddleCenter
        Dim footH As Integer = u(40)
        f.Label7.Bounds = New Rectangle(0, y, ClientW, footH)

        ' The window height follows the content, because it is taken from the final y plus the
        ' footer height.
        f.ClientSize = New Size(ClientW, y + footH)
        f.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' 원격 요청 창(frmRServer)에 가벼운 윈도우 스타일을 추가한다.
    ''' 디자이너 파일은 건드리지 않고, 화면 아래쪽에 '도움말 카드'를 하나 더 붙인다.
    ''' </summary>
    Friend Sub PolishRequestForm(f As frmRServer)
        ' A missing or disposed form is left untouched, since CreateGraphics and the control
        ' lookups below need a live form.
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub

        Dim s As Single = 1.0F
        Using g As Graphics = f.CreateGraphics()
            s = g.DpiX / 96.0F
        End Using
        Dim u As Func(Of Integer, Integer) = Function(v As Integer) CInt(v * s)

        f.SuspendLayout()

        MakeRoundButton(f.cmdConnect, BtnKind.Primary, 10.5F)
        ' MakeRoundButton skips a Nothing entry, so a missing button in this array does not stop
        ' the others.
        For Each b In {f.cmdRefresh, f.cmdChat, f.cmdChatHistory, f.cmdDisconnect}
            MakeRoundButton(b, BtnKind.Normal, 9.5F)
        Next

        ' 하단 버튼을 창 폭에 맞춰 다시 배치한다(cmdDisconnect 가 화면 밖으로 넘치는 것 방지).
        ' 세로 위치는 문의 내용 입력칸 바로 아래로 잡는다.
        Dim m As Integer = u(14)
        ' The button row starts 14 pixels below the message box. Buttons are laid left to right,
        ' each sized to its text plus 36 with an 8-pixel gap.
        Dim btnTop As Integer = f.txtInitMsg.Bottom + u(14)
        Dim btnH As Integer = u(42)
        Dim bx As Integer = m
        For Each b In {f.cmdConnect, f.cmdRefresh, f.cmdChat, f.cmdChatHistory}
            Dim w As Integer = TextRenderer.MeasureText(b.Text, b.Font).Width + u(36)
            ' The connect button is made wide enough for either its current text or the longer
            ' in-progress caption, whichever is wider.
            If b Is f.cmdConnect Then w = Math.Max(w, TextRenderer.MeasureText("연결 시도 중...", b.Font).Width + u(36))
            b.Bounds = New Rectangle(bx, btnTop, w, btnH)
            bx = b.Right + u(8)
        Next
        Dim disW As Integer = TextRenderer.MeasureText(f.cmdDisconnect.Text, f.cmdDisconnect.Font).Width + u(36)
        ' Disconnect is right-aligned, but Math.Max keeps it at or after bx. On a narrow form it
        ' therefore follows the last button instead of overlapping it.
        f.cmdDisconnect.Bounds = New Rectangle(Math.Max(bx, f.ClientSize.Width - m - disW), btnTop, disW, btnH)

        ' 옛 '1:1 상담 요청' 안내 그룹박스는 도움말 카드가 대신하므로 숨긴다.
        f.GroupBox1.Visible = False

        Dim cardTop As Integer = btnTop + btnH + u(16)
        ' The starting height of 100 is only provisional; the card's height is recomputed from the
        ' measured bullet rows.
        Dim card As New Panel With {.Bounds = New Rectangle(m, cardTop, f.ClientSize.Width - m * 2, u(100)), .BackColor = f.BackColor}
        Dim pad As Integer = u(16)
        Dim headFont As Font = UiFont(10.0F, FontStyle.Bold)
        Dim bodyFont As Font = UiFont(9.0F, FontStyle.Regular)
        Dim bulletText() As String = {
            "윈도우 방화벽에서 HelpMe.exe 를 허용해야 합니다.",
            "은행 사이트에 접속한 뒤에는 원격지원이 안 될 수 있으니 재부팅 후 요청해 주세요.",
            "외산 백신이나 보안 프로그램이 막을 수 있으니 보안 프로그램 상태를 확인해 주세요.",
            "그 밖에 원격지원이 안 되면 먼저 재부팅한 뒤 다시 요청해 보세요."}
        ' Text starts 30 pixels past the padding to leave room for the numbered chip.
        Dim textW As Integer = card.Width - pad * 2 - u(30)
        Dim rowY As Integer = pad + u(30)
        Dim bulletRects As New List(Of Rectangle)
        For i = 0 To bulletText.Length - 1
            ' 첫 줄은 텍스트로 시작해 끝에서 '방화벽 허용 방법' 링크 자리를 비켜 준다.
            Dim w As Integer = textW - If(i = 0, TextRenderer.MeasureText("방화벽 허용 방법", bodyFont).Width + u(12), 0)
            ' The first row is narrowed by the link's width plus 12. Each row's wrapped height is
            ' measured at its width, with a floor of 20 and 6 pixels between rows.
            Dim h As Integer = TextRenderer.MeasureText(bulletText(i), bodyFont, New Size(w, Integer.MaxValue), TextFormatFlags.WordBreak).Height
            h = Math.Max(h, u(20))
            bulletRects.Add(New Rectangle(pad + u(30), rowY, w, h))
            rowY += h + u(6)
        Next
        ' The trailing 6-pixel row gap is removed and bottom padding added, so the card ends pad
        ' below the last row.
        card.Height = rowY + pad - u(6)

        Dim link As New LinkLabel With {
            .Text = "방화벽 허용 방법",
            .AutoSize = True,
            .Font = bodyFont,
            .BackColor = Color.White,
            .LinkColor = Accent,
            .ActiveLinkColor = HeadBottom,
            .LinkBehavior = LinkBehavior.HoverUnderline
        }
        ' The link is placed 8 pixels right of the first bullet's widest wrapped line, at that
        ' row's top. If the text wraps, the link therefore sits beside the first line at the right
        ' edge of the text.
        Dim firstLabelW As Integer = TextRenderer.MeasureText(bulletText(0), bodyFont, New Size(bulletRects(0).Width, Integer.MaxValue), TextFormatFlags.WordBreak).Width
        link.Location = New Point(bulletRects(0).Left + firstLabelW + u(8), bulletRects(0).Top)
        ' Tries the firewall's allowed-apps page first and falls back to the firewall control
        ' panel item if that start throws; a second failure is ignored.
        AddHandler link.LinkClicked, Sub()
                                         Try
                                             Process.Start("control.exe", "/name Microsoft.WindowsFirewall /page pageConfigureApps")
                                         Catch ex As Exception
                                             Try
                                                 Process.Start("control.exe", "firewall.cpl")
                                             Catch
                                             End Try
                                         End Try
                                     End Sub
        card.Controls.Add(link)

        ' Draws the card border, an info badge and title, then each bullet from the rectangles
        ' measured earlier, so paint and layout agree.
        AddHandler card.Paint, Sub(sender, e)
                                   Dim g As Graphics = e.Graphics
                                   g.SmoothingMode = SmoothingMode.AntiAlias
                                   Using path = RoundRect(New RectangleF(0.5F, 0.5F, card.Width - 1.5F, card.Height - 1.5F), u(10))
                                       Using fill As New SolidBrush(Color.White), pen As New Pen(Line)
                                           g.FillPath(fill, path)
                                           g.DrawPath(pen, path)
                                       End Using
                                   End Using
                                   Dim mark As Integer = u(20)
                                   Using badge As New SolidBrush(Accent)
                                       g.FillEllipse(badge, pad, pad, mark, mark)
                                   End Using
                                   g.SmoothingMode = SmoothingMode.Default
                                   TextRenderer.DrawText(g, "i", UiFont(9.5F, FontStyle.Bold), New Rectangle(pad, pad, mark, mark), Color.White, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                                   TextRenderer.DrawText(g, "원격지원이 안 될 때", headFont, New Point(pad + mark + u(8), pad), Ink, TextFormatFlags.NoPrefix)
                                   For i = 0 To bulletText.Length - 1
                                       Dim r As Rectangle = bulletRects(i)
                                       Dim numSize As Integer = u(18)
                                       ' The fourth bullet (i = 3) gets a different chip colour
                                       ' and text colour from the rest.
                                       Dim chip As Color = If(i = 3, Color.FromArgb(255, 237, 213), Color.FromArgb(239, 246, 255))
                                       Dim chipInk As Color = If(i = 3, Warn, Accent)
                                       g.SmoothingMode = SmoothingMode.AntiAlias
                                       Using chipBrush As New SolidBrush(chip)
                                           g.FillEllipse(chipBrush, pad + u(1), r.Top + u(1), numSize, numSize)
                                       End Using
                                       g.SmoothingMode = SmoothingMode.Default
                                       TextRenderer.DrawText(g, CStr(i + 1), UiFont(8.5F, FontStyle.Bold), New Rectangle(pad + u(1), r.Top + u(1), numSize, numSize), chipInk, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
                                       TextRenderer.DrawText(g, bulletText(i), bodyFont, r, If(i = 3, Warn, Ink), TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
                                   Next
                               End Sub
        ' Bringing the card to the front keeps it above any existing control it may overlap.
        f.Controls.Add(card)
        card.BringToFront()

        ' The form height is reset to end m pixels below the card, growing or shrinking the window
        ' to fit.
        f.ClientSize = New Size(f.ClientSize.Width, card.Bottom + m)

        f.ResumeLayout(True)
    End Sub
End Module
