' Manages a side panel that can be collapsed into a clickable strip, detached into a floating
' window and docked back, while keeping its WebBrowser chat content and saving its state under the
' current user's registry hive. The constructor moves the given parts into a new Body panel inside
' the host, adds header buttons and a hidden DockStrip, wires header dragging, and hooks the
' form's Shown and FormClosed events. Collapse and Expand switch visibility between the host's
' other children and the strip. Undock moves Body into a FloatForm, and DockBack returns it to the
' host. FloatForm reports move messages back, so a translucent DockHint previews the drop zone,
' and a drop inside it calls DockBack through BeginInvoke. Each move of Body first snapshots the
' chat HTML and restores it afterwards on the message loop.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>
''' One instance owns one panel. Its state is set by mFloat, mCollapsed and Body's parent. Collapse
''' refuses while floating and Undock expands first, so these methods keep collapsed and floating
''' from holding at the same time.
''' </summary>
Public Class ChatDock

    ' 패널을 영역째 본 창에서 다른 창으로 '뜯어내고(떼어내기)', 떼어진 창을 코드로 그
    ' 영역에 붙여 넣기(붙이기)까지 묶어 주는 도구.

    ' ---- 창 흰색 머리줄(드래그 핸들)에 접기/떼어내기 버튼 달기 ----
    ' 바깥에서 만든 머리줄 패널(headerHost)을 우리 쪽에서도 안다. 거기에
    ' [접기][떼어내기] 버튼을 직접 얹는다. 마우스로 떼거나 코드로 붙인다.
    ' headerHost를 주면 그 위에, 안 주면 본문 맨 위에 별도 머리줄을 만들어 얹는다.
    Public Sub New(form As Form, host As Control, splitter As Control, parts As IList(Of Control),
           title As String, settingsKey As String, onChanged As Action(Of Boolean),
           Optional headerHost As Control = Nothing)
        mForm = form
        mHost = host
        mSplitter = splitter
        mKey = settingsKey
        mTitle = title
        mOnChanged = onChanged
        ' The host's starting width is the first remembered expanded width. Collapse, Undock and
        ' the registry restore overwrite it later.
        mExpandedWidth = host.Width

        ' The Body holds the panel content. Every DockStyle.Top control of
        ' the parts is stacked at the TOP, in original order. The panel also
        ' gets a header bar with the 접기 / 떼어내기 buttons so the panel is
        ' draggable + dockable.
        Body = New Panel With {
            .Dock = DockStyle.Fill, .BackColor = host.BackColor,
            .Name = "PanelChatDock"
        }
        ' Parts are sorted by their Dock value. Any part not docked Top or Bottom is forced to
        ' Fill, so a part docked Left, Right or None also ends up as Fill.
        Dim notTop As New List(Of Control)
        Dim tops As New List(Of Control)
        Dim bottoms As New List(Of Control)
        For Each c As Control In parts
            If c Is Nothing Then Continue For
            Select Case c.Dock
                Case DockStyle.Top
                    tops.Add(c)
                Case DockStyle.Bottom
                    bottoms.Add(c)
                Case Else
                    c.Dock = DockStyle.Fill
                    notTop.Add(c)
            End Select
        Next

        ' Add order matters because WinForms lays out docked children from the highest index down.
        ' Fill parts go in first so they dock last and take whatever space is left, then the
        ' bottoms, then the tops.
        Body.SuspendLayout()
        For Each c In notTop
            Body.Controls.Add(c)
        Next
        For Each c In bottoms
            Body.Controls.Add(c)
        Next
        ' Tops are added in reverse so the first Top part docks first and ends up at the very top.
        ' Example: tops A, B are added as B then A, which places A above B.
        For i As Integer = tops.Count - 1 To 0 Step -1
            Body.Controls.Add(tops(i))
        Next

        ' ---- [접기] [떼어내기] 버튼. 드래그/두 번 눌러 떼기는 머리줄에서 한다. ----
        ' 버튼에는 끌기 핸들러를 달지 않으므로 누르면 버튼 동작만 한다.
        btnCollapse = MakeHeaderButton("접기 ▶")
        btnFloat = MakeHeaderButton("떼어내기")
        mTip.SetToolTip(btnCollapse, "오른쪽 영역을 오른쪽 끝으로 접습니다. 끝의 좁은 띠를 누르면 원래 폭으로 펼칩니다.")
        AddHandler btnCollapse.Click, Sub() Collapse()
        ' The float button toggles: it docks back when floating and otherwise undocks with no
        ' drag. UpdateButtons renames it to match the current state.
        AddHandler btnFloat.Click, Sub()
                                       If IsFloating Then DockBack() Else Undock(False)
                                   End Sub
        ' The group docks Right inside the header. Its width is set by LayoutButtons, not here.
        mButtons = New Panel() With {.Dock = DockStyle.Right, .BackColor = Color.Transparent}
        mButtons.Controls.Add(btnCollapse)
        mButtons.Controls.Add(btnFloat)
        ' 버튼 크기/넓이는 이 줄 높이에 맞게 따른다.
        AddHandler mButtons.Resize, Sub() LayoutButtons()

        ' Without a supplied header, a HeaderBar is made and added to Body after all parts, so it
        ' docks first and sits above every Top part.
        If headerHost Is Nothing Then
            ' 머리줄이 없으면 본문 위에 별도 머리줄을 만든다.
            headerHost = New HeaderBar(title) With {.Dock = DockStyle.Top, .Height = 30}
            Body.Controls.Add(headerHost)
        End If
        headerHost.Controls.Add(mButtons)
        mButtons.BringToFront()
        ' Button colors follow the header's effective opaque back color now and on each later
        ' BackColorChanged of the header.
        SyncButtonBack(headerHost)
        AddHandler headerHost.BackColorChanged, Sub() SyncButtonBack(headerHost)
        ' Bringing mButtons to the front made it dock last. Fill children are brought in front of
        ' it again so they dock after the Right-docked group and take only the space beside it.
        For Each cc As Control In headerHost.Controls
            ' 채움(Fill) 컨트롤만 앞으로 보내 오른쪽 버튼 묶음 옆을 채우게 한다.
            If cc.Dock = DockStyle.Fill Then cc.BringToFront()
        Next
        ' 그 머리줄을 끌면 영역이 떼어진다(버튼에는 끌기 핸들러를 달지 않는다).
        AttachDrag(headerHost)
        Body.ResumeLayout(True)

        host.SuspendLayout()
        host.Controls.Add(Body)
        ' Index 0 makes Body dock last among the host's children, so as a Fill control it takes
        ' only the space the other children leave.
        host.Controls.SetChildIndex(Body, 0)

        ' The collapsed strip lives in the host next to the body; both are
        ' toggled by Collapse()/Expand(). Only one is kept visible at a time.
        mStrip = New DockStrip With {
            .Dock = DockStyle.Fill,
            .Visible = False
        }
        mTip.SetToolTip(mStrip, "누르면 오른쪽 영역을 원래 폭으로 펼칩니다.")
        AddHandler mStrip.Click, Sub() Expand()
        host.Controls.Add(mStrip)
        ' The strip also goes to index 0, ahead of Body. Both are Fill, and Collapse and Expand
        ' keep only one of them visible.
        host.Controls.SetChildIndex(mStrip, 0)
        host.ResumeLayout(True)

        ' Sets the button text, tooltip and collapse visibility for the attached state and runs
        ' the first button layout.
        UpdateButtons()

        ' The registry restore waits for Shown because Form_Shown needs a visible form. FormClosed
        ' saves the state.
        AddHandler form.Shown, AddressOf Form_Shown
        AddHandler form.FormClosed, AddressOf Form_FormClosed
    End Sub

    ' ---- Button factory: slim text button for the header ----
    Private Function MakeHeaderButton(text As String) As Button
        Dim b As New Button With {
            .Text = text, .TabStop = False, .UseVisualStyleBackColor = True, .Height = 24
        }
        ' 크기는 LayoutButtons가 머리줄 높이에 맞춘다. 여기선 기본 필을
        ' 둥글게 다듬기만 한다.
        Try
            ' Styling comes from ChatView.MakePill. Any exception it throws is swallowed, leaving
            ' the button with its default look.
            ChatView.MakePill(b, False, True, 8.5F)
        Catch
        End Try
        ' 버튼 텍스트가 바뀌면(예: 떼어내기/붙이기 토글) 폭을 다시 잰다.
        AddHandler b.TextChanged, Sub() LayoutButtons()
        ' 표시/숨김이 바뀌면(떠 있을 때 숨김) 나머지 버튼이 그 자리를 채운다.
        AddHandler b.VisibleChanged, Sub() LayoutButtons()
        Return b
    End Function

    ' On the attached path the Body's parent is mHost. When floating the
    ' Body is parked in the FloatForm.
    Private mForm As Form
    ''' <summary>
    ''' Home parent of Body. DockBack puts Body back here, and Collapse hides the host's other
    ''' visible children.
    ''' </summary>
    Private mHost As Control
    ''' <summary>
    ''' Splitter beside the host. It is disabled while collapsed and re-enabled by Expand.
    ''' </summary>
    Private mSplitter As Control
    ''' <summary>
    ''' Prefix for the registry value names _Bounds, _Width, _Float and _Collapsed.
    ''' </summary>
    Private mKey As String
    Private mTitle As String
    ''' <summary>
    ''' Called with True after Body moves into the float window and with False after it returns,
    ''' both while the main form's layout is suspended.
    ''' </summary>
    Private mOnChanged As Action(Of Boolean)

    ''' <summary>
    ''' The panel that moves between the host and the float window. It is exposed so callers can
    ''' reach the content.
    ''' </summary>
    Public ReadOnly Body As Panel
    Private mStrip As DockStrip
    ' ---- Top header: minimal 30px + 접기/떼어내기 buttons on the right ----
    Private mButtons As Panel                  ' 연한 머리줄에 눌러 붙는 버튼 묶음
    Private ReadOnly btnFloat As Button
    Private ReadOnly btnCollapse As Button
    Private ReadOnly mTip As New ToolTip

    Private mFloat As FloatForm
    Private mCollapsed As Boolean
    ''' <summary>
    ''' Width to restore on Expand or DockBack. It is saved through ExpandedWidth.
    ''' </summary>
    Private mExpandedWidth As Integer
    ' Controls we explicitly hid when collapsing (e.g. right splitter).
    ' Expand restores exactly these and nothing else.
    Private ReadOnly mHiddenByCollapse As New List(Of Control)
    ' Last float window rect — kept in screen coords so re-opening the
    ' float (or its dock-back) returns to the same spot and size.
    Private mLastFloatBounds As Rectangle = Rectangle.Empty
    ''' <summary>
    ''' Makes Form_Shown apply the registry state only once.
    ''' </summary>
    Private mRestored As Boolean
#Region "Win32"
    Private Declare Function ReleaseCapture Lib "user32.dll" () As Boolean
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer,
                                         cx As Integer, cy As Integer, flags As Integer) As Boolean
    End Function

#End Region
    ''' <summary>
    ''' Sending WM_NCLBUTTONDOWN with HTCAPTION after ReleaseCapture makes Windows run its own
    ''' caption drag loop on the float window while the button is still held.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2
    ''' <summary>
    ''' ShowHint passes these so the hint is shown and repositioned without taking activation.
    ''' </summary>
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_SHOWWINDOW As Integer = &H40
    ''' <summary>
    ''' Key under HKEY_CURRENT_USER shared by every instance. mKey keeps each instance's values
    ''' apart.
    ''' </summary>
    Private Const RegPath As String = "Software\LanvibexCS\ChatDock"
    ' Collapsed strip width: a narrow dock the user can still click to reopen.
    Private Const StripWidth As Integer = 26
#Region "머리줄"
    ' ---- Header host: flat white bar with the panel title. The title also
    ' doubles as the drag handle so the user can grab it and pull the panel
    ' out of its card. The 접기/떼어내기 buttons sit on its right edge.
    Private Class HeaderBar
        Inherits Panel
        Private ReadOnly mLabel As Label

        Public Sub New(title As String)
            BackColor = Color.White
            DoubleBuffered = True

            mLabel = New Label With {
                .Text = "  " & title,
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = Color.FromArgb(31, 41, 55),
                .BackColor = Color.Transparent
            }
            ' If the font cannot be created, the label keeps its default font.
            Try
                mLabel.Font = New Font("맑은 고딕", 9.5F, FontStyle.Bold)
            Catch
            End Try
            Controls.Add(mLabel)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Thin bottom separator line so the bar reads as a header.
            Using pen As New Pen(Color.FromArgb(203, 213, 225))
                ' Drawn at Height - 1 so the line stays inside the client area at the bottom edge.
                e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
            End Using
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Owner-drawn control shown in place of the collapsed content. The ChatDock constructor wires
    ''' its Click to Expand.
    ''' </summary>
    Private Class DockStrip
        Inherits Control
        ''' <summary>
        ''' Hover flag set on mouse enter and cleared on leave. Each change repaints with or without
        ''' the highlight fill.
        ''' </summary>
        Private mHot As Boolean

        Public Sub New()
            ' Double buffering avoids flicker on the hover repaints, and ResizeRedraw repaints the
            ' whole strip when its size changes.
            SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or
                     ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
            BackColor = Color.FromArgb(241, 245, 249)
            Cursor = Cursors.Hand
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            mHot = True
            Invalidate()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            mHot = False
            Invalidate()
            MyBase.OnMouseLeave(e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            g.Clear(If(mHot, Color.FromArgb(219, 234, 254), BackColor))
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            ' Just a thin divider so the strip doesn't look like crop.
            Using pen As New Pen(Color.FromArgb(203, 213, 225)) : g.DrawLine(pen, 0, 0, 0, Height) : End Using

            ' 좁은 띠 위쪽에 펼치기 화살표 하나.
            Dim chevronColor = Color.FromArgb(37, 99, 235)
            Using f As New Font("맑은 고딕", 10.0!, FontStyle.Bold), b As New SolidBrush(chevronColor)
                Dim sz = g.MeasureString("◀", f)
                ' Centered horizontally. Example: a 26 px strip and a glyph measuring 14 px give x
                ' = (26 - 14) / 2 = 6.
                g.DrawString("◀", f, b, (Width - sz.Width) / 2.0!, 10.0!)
            End Using

            ' Vertical label that hints the dock can be opened.
            Using f As New Font("맑은 고딕", 9.0!), b = New SolidBrush(Color.FromArgb(55, 65, 81))
                Dim text = "대화 펼치기"
                Dim sz = g.MeasureString(text, f)
                Dim st = g.Save()
                ' After moving to (Width + text height) / 2 and rotating 90 degrees clockwise, the
                ' text runs downward from y = 40. Its line height extends leftward from that x, so
                ' the text column is centered in the strip.
                g.TranslateTransform((Width + sz.Height) / 2.0!, 40.0!)
                g.RotateTransform(90.0!)
                g.DrawString(text, f, b, 0.0!, 0.0!)
                g.Restore(st)
            End Using
        End Sub
    End Class

#Region "Dock/undock"

    ''' <summary>True when the panel is detached (Floating).</summary>
    Public ReadOnly Property IsFloating As Boolean
        Get
            ' mFloat can still point to a disposed form. That case counts as attached.
            Return mFloat IsNot Nothing AndAlso Not mFloat.IsDisposed
        End Get
    End Property

    ''' <summary>True when the panel's body is collapsed so only the
    ''' host side strip is visible.</summary>
    Public ReadOnly Property IsCollapsed As Boolean
        Get
            Return mCollapsed
        End Get
    End Property

    ''' <summary>Width we'll restore when expanding.</summary>
    Public ReadOnly Property ExpandedWidth As Integer
        Get
            ' While collapsed the host is only the strip width, and while floating with the host
            ' hidden its width is meaningless, so the remembered width is reported. Otherwise the
            ' live host width is returned.
            If mCollapsed OrElse (IsFloating AndAlso Not mHost.Visible) Then Return mExpandedWidth
            Return mHost.Width
        End Get
    End Property

#Region "접어넣기"
    ''' <summary>
    ''' Collapse the panel so only a thin vertical strip remains on the
    ''' host's right edge; clicking the strip calls Expand().
    ''' </summary>
    Public Sub Collapse()
        ' A floating panel cannot collapse. A second Collapse is ignored so mExpandedWidth is not
        ' overwritten with the strip width.
        If mCollapsed OrElse IsFloating Then Return
        mExpandedWidth = mHost.Width
        mHost.SuspendLayout()
        ' Hide every visible control EXCEPT our strip — splitters and all.
        mHiddenByCollapse.Clear()
        ' Every visible child except the strip is hidden and recorded, Body included, so Expand
        ' restores exactly that set. Children that were already hidden stay hidden after Expand.
        For Each c As Control In mHost.Controls
            If c IsNot mStrip AndAlso c.Visible Then
                mHiddenByCollapse.Add(c)
                c.Visible = False
            End If
        Next
        mStrip.Visible = True
        mCollapsed = True
        ' The host shrinks to the 26 px strip width. The strip is Fill, so it covers the whole
        ' host.
        mHost.Width = StripWidth
        mHost.ResumeLayout(True)
        ' Freeze the divider drag: the sister's splitter re-drags this
        ' panel's width against mExpandedWidth otherwise, which fights
        ' the collapse whenever something forces a layout pass.
        ' It gets re-enabled in Expand().
        mSplitter.Enabled = False
    End Sub

    ''' <summary>
    ''' Restore the body after a previous collapse.
    ''' </summary>
    Public Sub Expand()
        ' Only acts when collapsed, so a strip click or Undock's pre-expand does nothing
        ' otherwise.
        If Not mCollapsed Then Return
        mHost.SuspendLayout()
        mStrip.Visible = False
        ' Restore exactly the controls we hid (splitters, etc).
        For Each c In mHiddenByCollapse
            ' Controls disposed since the collapse are skipped.
            If Not c.IsDisposed Then c.Visible = True
        Next
        mHiddenByCollapse.Clear()
        mCollapsed = False

        ' The width is clamped to at most half the host parent's client width, but not under 200.
        ' Example: parent 1000 with 700 remembered gives min(700, 500) = 500. A parent of 300
        ' gives maxW 200, so the width is 200.
        Dim maxW As Integer = Math.Max(200, mHost.Parent.ClientSize.Width \ 2)    ' RIGHT - side dock, at most half unless that is under 200
        mHost.Width = Math.Max(200, Math.Min(mExpandedWidth, maxW))
        mHost.ResumeLayout(True)
        mSplitter.Enabled = True
        mStrip.Invalidate()
    End Sub
#End Region
#Region "떼어내기"
    ''' <summary>Detach: pop the body content into a separate Form.
    ''' <paramref name="grabOffset"/> (when startDrag=True) holds the body
    ''' point the user is already gripping; the float is parked so the
    ''' cursor lands on that exact point — that's why the window "follows"
    ''' the pointer instead of flipping. <paramref name="bounds"/> is used
    ''' as the float's rect when given.</summary>
    Public Sub Undock(startDrag As Boolean,
                     Optional grabOffset As Point = Nothing,
                     Optional bounds As Rectangle = Nothing)
        ' Ignored when already floating. A collapsed panel is expanded first so Body is visible
        ' and has a real size to measure.
        If IsFloating Then Return
        If mCollapsed Then Expand()
        ' Snapshot of each WebBrowser's body HTML under Body, taken before the move. CheckChat
        ' uses it afterwards.
        Dim savedWebs = SaveChat()

        ' Capture the body's rect in SCREEN coords BEFORE we steal it. The
        ' float always inherits this — moving the strip never resets the
        ' window to a corner.
        Dim bodyScreenRect = Body.RectangleToScreen(Body.ClientRectangle)

        ' Remember the host width so docking back restores it.
        mExpandedWidth = mHost.Width

        ' Build the float form FIRST so its Handle exists before we read
        ' Size/ClientSize.
        mFloat = New FloatForm(Me) With {
            .Text = mTitle,
            .StartPosition = FormStartPosition.Manual,
            .Font = mForm.Font, .ForeColor = mForm.ForeColor,
            .BackColor = Body.BackColor
        }
        ' Copying the owner's icon is optional. If it fails, the float keeps its default icon.
        Try : mFloat.Icon = mForm.Icon : Catch : End Try
        ' Force the handle into existence BEFORE touching Size/ClientSize.
        ' The outer frame = inner size + the window chrome delta.
        Dim chromeSize As Size
        Dim floatBounds As Rectangle
        ' Reading Handle creates the window, so Size minus ClientSize gives the border and caption
        ' size. Example: outer 316x439 with client 300x400 gives chrome 16x39.
        Dim h = mFloat.Handle
        chromeSize = mFloat.Size - mFloat.ClientSize
        ' Placement order: follow the drag position, else the explicit bounds, else the last float
        ' rect, else the body's own screen rect shifted 40 px left. The client size is at least
        ' 300x400.
        If startDrag Then
            ' Align body-grab-point so it lands practically on the cursor.
            Dim targetSize As New Size(
                Math.Max(300, bodyScreenRect.Width) + chromeSize.Width,
                Math.Max(400, bodyScreenRect.Height) + chromeSize.Height)
            ' Offset from the outer frame to the client origin: half the side border across, and
            ' the caption height minus that half-border down. With chrome 16x39 this is (8, 31).
            Dim grabInFloat As New Point(chromeSize.Width \ 2, chromeSize.Height - chromeSize.Width \ 2)
            Dim p = Cursor.Position
            ' Subtracting grabOffset and grabInFloat from the cursor puts the same Body point
            ' under the cursor. Example: cursor (900,200), grab (50,10) and (8,31) give the
            ' top-left (842,159).
            floatBounds = New Rectangle(p.X - grabOffset.X - grabInFloat.X,
                                        p.Y - grabOffset.Y - grabInFloat.Y,
                                        targetSize.Width, targetSize.Height)
        ElseIf Not bounds.IsEmpty Then
            floatBounds = bounds
        ElseIf Not mLastFloatBounds.IsEmpty Then
            floatBounds = mLastFloatBounds
        Else
            ' Inner size = rendered body, outer = inner + window chrome.
            floatBounds = New Rectangle(bodyScreenRect.X - 40, bodyScreenRect.Y,
                                        Math.Max(300, bodyScreenRect.Width) + chromeSize.Width,
                                        Math.Max(400, bodyScreenRect.Height) + chromeSize.Height)
        End If
        ' Drag placement skips KeepOnScreen so the window stays under the cursor. Other rects may
        ' come from the registry or a former monitor layout.
        If Not startDrag Then floatBounds = KeepOnScreen(floatBounds)
        mFloat.Bounds = floatBounds

        mForm.SuspendLayout()
        ' Reparenting moves all content, including any WebBrowser, into the float. The callback
        ' runs inside the suspended layout so the main form reflows once.
        Body.Parent = mFloat
        mOnChanged?.Invoke(True)
        mForm.ResumeLayout(True)

        ' Buttons that need to know the new presence state.
        UpdateButtons()
        ' Showing the float with the main form as owner keeps it above that form.
        mFloat.Show(mForm)

        ' Finally re-fetch saved HTML into the rebuilt WebBrowser.
        CheckChat(savedWebs)

        If startDrag Then
            ' Hand the mouse over to the window manager so the window follows
            ' the cursor with no extra MouseMove round-trips.
            ReleaseCapture()
            ' Only in drag mode. The left button is still down, so the system move loop carries on
            ' the drag, and FloatForm's WndProc then sees WM_MOVING and drives the dock hint.
            SendMessage(mFloat.Handle, WM_NCLBUTTONDOWN, CType(HTCAPTION, IntPtr), IntPtr.Zero)
        End If
    End Sub

    ''' <summary>Reattach a previously floated body into the host.</summary>
    Public Sub DockBack()
        If Not IsFloating Then Return
        ' Removes any visible dock preview before the float goes away.
        HideHint()

        ' Capture the current floating window rect BEFORE tearing it down.
        ' Re-opening restores this size instead of guessing.
        RememberFloatBounds()
        Dim savedWebs = SaveChat()
        ' A local copy is needed because mFloat is cleared first, so IsFloating already reports
        ' False in the callback and in UpdateButtons.
        Dim floatForm = mFloat

        mForm.SuspendLayout()
        Body.Parent = mHost
        ' Back to index 0 so Body again docks last as a Fill control.
        mHost.Controls.SetChildIndex(Body, 0)
        mFloat = Nothing
        mOnChanged?.Invoke(False)

        ' A host narrower than 120 px gets the remembered width, at least 200. Example: width 26
        ' with 450 remembered becomes 450; with 150 remembered it becomes 200.
        If mHost.Width < 120 Then mHost.Width = Math.Max(200, mExpandedWidth)
        mForm.ResumeLayout(True)

        UpdateButtons()

        ' Dispose the float window.
        floatForm.AllowClose = True
        ' With AllowClose set, OnFloatClosing lets this Close through instead of cancelling it and
        ' scheduling another DockBack.
        Try
            floatForm.Close()
            floatForm.Dispose()
        Catch
        End Try

        ' Lastly point the saved web contents back into the control that
        ' we parked them inside.
        CheckChat(savedWebs)

        ' Pop the owner Form back up so the user doesn't get stuck on a
        ' backdrop of the main app after closing the float window.
        Try
            ' Activates the main form only when it is shown and not minimized.
            If mForm.Visible AndAlso mForm.WindowState <> FormWindowState.Minimized Then mForm.Activate()
        Catch
        End Try
    End Sub
#End Region
#Region "흰색 머리줄 버튼 상태"

    ''' <summary>
    ''' Reentrancy flag for LayoutButtons.
    ''' </summary>
    Private mInButtonLayout As Boolean

    ' 머리줄 색을 따른다(연한 머리줄 위에 흰 버튼은 대비가 약하다). 바깥이
    ' 다른 색을 쓰면 BackColorChanged로 계속 따라간다.
    Private Sub SyncButtonBack(header As Control)
        ' Walks up from the header to the first fully opaque back color, so a Transparent header
        ' takes its ancestor's color. It falls back to white if none is found.
        Dim c As Color = Color.White
        Dim p As Control = header
        While p IsNot Nothing
            If p.BackColor.A = 255 Then
                c = p.BackColor : Exit While
            End If
            p = p.Parent
        End While
        mButtons.BackColor = c
        ' Hover, press and checked colors equal the background so the buttons keep one fill. These
        ' FlatAppearance colors apply only to flat-styled buttons.
        For Each b In {btnFloat, btnCollapse}
            b.BackColor = c : b.FlatAppearance.BorderSize = 0
            b.FlatAppearance.MouseOverBackColor = c
            b.FlatAppearance.MouseDownBackColor = c
            b.FlatAppearance.CheckedBackColor = c : b.Invalidate()
        Next
    End Sub

    ' 버튼의 높이를 머리줄(줄 높이)에 맞추고, 보이는 것들을 위치·넓이대로
    ' 배치한다. 버튼 묶음 넓이 = 버튼 합. 숨긴 버튼은 건너뛴다.
    Private Sub LayoutButtons()
        If mInButtonLayout OrElse mButtons Is Nothing Then Return
        mInButtonLayout = True
        ' Reentrancy guard: resizing the buttons and the panel raises
        ' Resize again.
        Try
            ' Layout starts at x = 2 with a 4 px gap after each button. The panel width is the
            ' final x plus 2.
            Dim x As Integer = 2
            ' Button height is the panel height minus 6, clamped to 18..24. Example: a 30 px
            ' header gives 24, and a 22 px one gives 18.
            Dim h = Math.Min(24, Math.Max(18, mButtons.Height - 6))
            For Each b In {btnFloat, btnCollapse}
                If b Is Nothing OrElse Not b.Visible Then Continue For
                ' Width is the measured text width plus 22 px of padding, at least 52, so a text
                ' change resizes the button.
                b.Width = Math.Max(52, TextRenderer.MeasureText(b.Text, b.Font).Width + 22)
                b.Height = h
                b.Location = New Point(x, Math.Max(0, (mButtons.Height - h) \ 2))
                x += b.Width + 4
            Next
            ' Example: visible buttons 70 and 60 wide move x from 2 to 76 to 140, giving a panel
            ' width of 142. It is assigned only when it differs, because the assignment raises
            ' Resize again.
            If mButtons.Width <> x + 2 Then mButtons.Width = x + 2
        Finally
            mInButtonLayout = False
        End Try
    End Sub

    Private Sub UpdateButtons()
        ' Called after each state change. Changing the text raises TextChanged, and the visibility
        ' change raises VisibleChanged, so layout may also run through those handlers.
        btnFloat.Text = If(IsFloating, "붙이기", "떼어내기")
        mTip.SetToolTip(btnFloat, If(IsFloating,
                                        "원래 자리(원격지원 창 오른쪽)에 다시 붙입니다. 이 창을 원래 자리로 끌어 놓아도 붙습니다.",
                                        "이 영역을 별도 창으로 띄웁니다. 머리 줄을 마우스로 끌어 내도 됩니다."))
        btnCollapse.Visible = Not IsFloating     ' a floating window can't collapse into a strip
        LayoutButtons()
    End Sub
#End Region
#Region "끌어다놓기"
    ' ---- Drag the panel header to undock (and drop back into place):
    ' grab an empty area of the header, move the mouse, and the window
    ' pops out flush with the cursor. ----
    Private mDownPt As Point
    ''' <summary>
    ''' The header control that was pressed. Non-null means a drag may start. It is cleared on mouse
    ''' up, on double-click and when a drag begins.
    ''' </summary>
    Private mDownCtl As Control
    ''' <summary>
    ''' Blocks reentrant MouseMove handling while Undock or the system move loop runs inside the
    ''' handler.
    ''' </summary>
    Private mDragging As Boolean

    ' Recursively wire the mouse handlers onto every control inside the
    ' header, skipping interactive widgets.
    Private Sub AttachDrag(c As Control)
        ' Buttons, text boxes and the button group with its children are skipped, so only passive
        ' header parts start drags or toggle on double-click.
        If TypeOf c Is ButtonBase OrElse TypeOf c Is TextBoxBase OrElse c Is mButtons Then Return
        c.Cursor = Cursors.SizeAll                          ' "this thing can move"
        mTip.SetToolTip(c, "끌면 별도 창으로 떼어집니다. 떼어진 창을 원래 자리로 끌어 놓으면 다시 붙습니다. (두 번 누르기: 떼기/붙이기)")
        AddHandler c.MouseDown, AddressOf Header_MouseDown
        AddHandler c.MouseMove, AddressOf Header_MouseMove
        AddHandler c.MouseUp, Sub() mDownCtl = Nothing       ' mouse released: no drag pending
        AddHandler c.DoubleClick, Sub()
                                      mDownCtl = Nothing      ' a double-click is toggle, not a drag
                                      If IsFloating Then DockBack() Else Undock(False)  ' 두 번 눌러도 떼기/붙이기
                                  End Sub
        For Each ch As Control In c.Controls : AttachDrag(ch) : Next
    End Sub

    Private Sub Header_MouseDown(sender As Object, e As MouseEventArgs)
        ' Only a single left press arms a drag. The second press of a double-click does not re-arm
        ' it, which leaves DoubleClick to toggle.
        If e.Button = MouseButtons.Left AndAlso e.Clicks <= 1 Then mDownCtl = sender : mDownPt = e.Location
    End Sub

    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        ' Needs an armed press, no drag already running, and the left button still held, checked
        ' live in case the release went elsewhere.
        If mDownCtl Is Nothing OrElse mDragging OrElse (Control.MouseButtons And MouseButtons.Left) = 0 Then Return
        ' SystemInformation.DragSize keeps this calibrated to the user's
        ' Windows accessibility settings (touch screens, high-DPI, etc).
        Dim drag = SystemInformation.DragSize
        ' Movement must reach twice the system drag size on either axis. Example: a 4x4 drag size
        ' needs 8 px horizontally or vertically.
        If Math.Abs(e.X - mDownPt.X) < drag.Width * 2 AndAlso Math.Abs(e.Y - mDownPt.Y) < drag.Height * 2 Then Return
        Dim head As Control = mDownCtl : mDownCtl = Nothing : mDragging = True
        Try
            ' When floating, the header is inside the float window, so dragging it just moves that
            ' window.
            If IsFloating Then
                ' Already floating — hand the mouse to the window manager so
                ' the window follows the cursor.
                ReleaseCapture()
                SendMessage(mFloat.Handle, WM_NCLBUTTONDOWN, CType(HTCAPTION, IntPtr), IntPtr.Zero)
            Else
                ' mDownPt is in the pressed control's coordinates. Converting through screen
                ' coordinates gives the grip point relative to Body's client area, which Undock
                ' takes as grabOffset.
                Dim clientGrab = Body.PointToClient(head.PointToScreen(mDownPt))
                Undock(True, clientGrab)    ' park the float so the cursor lands on the grip point
            End If
        Catch
        Finally
            mDragging = False
        End Try
    End Sub
    ''' <summary>
    ''' The zone is the right-hand band of the host's parent in screen coordinates. It is Empty
    ''' while the main form is hidden or minimized, or the host parent is missing or hidden.
    ''' </summary>
    Private Function DockZone() As Rectangle
        Try
            ' 위치만으로 결정한다. 오른쪽 영역의 넓이는 사용자가 정하니, 넓이를
            ' 핑계로 막지 않는다.
            If Not mForm.Visible OrElse mForm.WindowState = FormWindowState.Minimized Then Return Rectangle.Empty
            Dim hp As Control = mHost.Parent
            If hp Is Nothing OrElse Not hp.Visible Then Return Rectangle.Empty
            Dim hr = hp.RectangleToScreen(hp.ClientRectangle)
            ' The width is the remembered width (at least 200), capped at a third of the parent
            ' and not below 90. Example: parent 1200 with 400 remembered gives 400, and parent 600
            ' gives 200.
            Dim zw = Math.Max(90, Math.Min(Math.Max(mExpandedWidth, 200), hr.Width \ 3))
            Return New Rectangle(hr.Right - zw, hr.Top, zw, hr.Height)
        Catch
            Return Rectangle.Empty
        End Try
    End Function

    ''' <summary>
    ''' Created on the first hover over the zone and disposed when the main form closes.
    ''' </summary>
    Private mHint As DockHint

    ' 떼어진 창이 끌리는 동안, 커서가 원위치 영역 안에 있으면 연한 청색 띠로
    ' 실시간 표시한다(도킹 미리보기).
    Friend Sub OnFloatMoving()
        ' Runs on each WM_MOVING of the float. The cursor position, not the window rect, is tested
        ' against the zone.
        Dim z = DockZone()
        If Not z.IsEmpty AndAlso z.Contains(Cursor.Position) Then
            ShowHint(z)
        Else
            HideHint()
        End If
    End Sub
    Friend Sub OnFloatMoveEnd()
        Dim z = DockZone()
        ' Docks only if the hint was showing and the cursor is still inside the zone, so a drop
        ' elsewhere just records the new position.
        Dim doDock As Boolean = mHint IsNot Nothing AndAlso mHint.Visible AndAlso Not z.IsEmpty AndAlso z.Contains(Cursor.Position)
        HideHint()
        If doDock Then
            ' 커서가 원위치 영역에서 놓이면 다시 붙인다.
            mForm.BeginInvoke(New Action(AddressOf DockBack)) ' 드래그 컨텍스트 안에서 Parent/Close 금지 — 루프 밖에서 실행
        Else
            ' Keeps the moved position for the next undock and for saving.
            RememberFloatBounds()
        End If
    End Sub


    Private Sub ShowHint(z As Rectangle)
        Try
            If mHint Is Nothing OrElse mHint.IsDisposed Then mHint = New DockHint()
            ' Bounds are set only when the hint appears. SetWindowPos then places it just below
            ' the float, or at the top of the z-order when not floating.
            If Not mHint.Visible Then mHint.Bounds = z : mHint.Visible = True
            ' 미리보기를 떼어낸 창 바로 아래 순서로 놓아 떼어낸 창이 가려지지 않게 한다.
            SetWindowPos(mHint.Handle, If(IsFloating, mFloat.Handle, IntPtr.Zero),
                         z.X, z.Y, z.Width, z.Height, SWP_NOACTIVATE Or SWP_SHOWWINDOW)
        Catch

        End Try
    End Sub

    Private Sub HideHint()
        Try
            If mHint IsNot Nothing AndAlso Not mHint.IsDisposed AndAlso mHint.Visible Then mHint.Visible = False
        Catch

        End Try
    End Sub
    ' 화면 위에 떠서 도킹 자리를 드러내는, 가장자리 경계 없는 연한 청색 창.
    ' 클릭을 빼앗거나 포커스를 훔치지 않는다(NoActivate) —
    ' 실제 도킹은 따로 드롭 때 일어난다.
    Private Class DockHint
        Inherits Form
        Public Sub New()
            FormBorderStyle = FormBorderStyle.None : ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ' At 30 percent opacity, the window under the hint shows through.
            BackColor = Color.FromArgb(37, 99, 235) : Opacity = 0.3
        End Sub
        ' SetWindowPos로 떼어낸 창 바로 아래에 배치하므로 TopMost 불필요.
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim cp = MyBase.CreateParams
                ' The transparent extended style lets mouse input pass through to the windows
                ' below. The other two styles keep the hint from taking focus and from appearing
                ' as a normal app window.
                cp.ExStyle = cp.ExStyle Or &H8000000 Or &H80 Or &H20 ' NOACTIVATE | TOOLWINDOW | TRANSPARENT
                Return cp
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Bounds are recorded on each close attempt, including one that becomes a dock-back.
    ''' </summary>
    Friend Sub OnFloatClosing(e As FormClosingEventArgs, allowClose As Boolean)
        RememberFloatBounds()
        If allowClose OrElse e.CloseReason <> CloseReason.UserClosing Then Return      ' DockBack이나 앱 종료로 닫히는 것은 그대로 둔다
        ' Cancelling and deferring keeps the float alive during its own closing event. DockBack
        ' later closes it with AllowClose set.
        e.Cancel = True
        mForm.BeginInvoke(New Action(AddressOf DockBack)) ' X 버튼은 창을 닫지 않고 다시 붙인다
    End Sub
#End Region
#Region "웹 저장·복구"
    ' ---- Web contents ----
    ' 떼어내기/붙이기로 부모가 바뀌면 WebBrowser 문서가 다시 만들어질 수 있으므로
    ' 본문 HTML을 저장했다가 복구한다.
    Private Function FindWebs(root As Control) As List(Of WebBrowser)
        ' Depth-first walk with an explicit stack over root and all its descendants. It returns
        ' every WebBrowser found, in stack order.
        Dim res As New List(Of WebBrowser)

        Dim q As New Stack(Of Control) : q.Push(root)
        While q.Count > 0
            Dim c = q.Pop()
            Dim wb As WebBrowser = TryCast(c, WebBrowser)
            If wb IsNot Nothing Then res.Add(wb)
            For Each ch As Control In c.Controls : q.Push(ch) : Next
        End While
        Return res
    End Function

    ' 문서 본문의 HTML (없으면 빈 문자열).
    Private Function BodyHtml(w As WebBrowser) As String
        Try
            ' A missing document or body, or any exception, yields an empty string.
            If w.Document Is Nothing OrElse w.Document.Body Is Nothing Then Return ""
            Return If(w.Document.Body.InnerHtml, "")
        Catch
            Return ""
        End Try
    End Function

    ' 각 WebBrowser와 그 본문 HTML.
    Private Function SaveChat() As Dictionary(Of WebBrowser, String)
        Dim d As New Dictionary(Of WebBrowser, String)
        ' Keyed by control instance, so the same WebBrowser objects can be found again after
        ' reparenting.
        For Each wb In FindWebs(Body) : d(wb) = BodyHtml(wb) : Next
        Return d
    End Function

    Private Sub CheckChat(saved As Dictionary(Of WebBrowser, String))
        Try
            ' Deferred with BeginInvoke so it runs after the reparent and Show have been
            ' processed.
            mForm.BeginInvoke(Sub()
                                  For Each kv In saved
                                      Try
                                          Dim wb = kv.Key
                                          If wb.IsDisposed Then Continue For
                                          ' Empty snapshots are skipped, so a browser that had no
                                          ' content is not rebuilt.
                                          If String.IsNullOrEmpty(kv.Value) Then Continue For
                                          ' 문서가 거의 그대로 남아 있으면 맨 아래로 스크롤만 한다.
                                          If BodyHtml(wb).Length >= kv.Value.Length \ 2 Then
                                              ChatView.ScrollToBottom(wb, Nothing) : Continue For
                                          End If
                                          ' 문서가 비었으면 채팅 페이지를 다시 만들고 저장한 HTML을 넣는다.
                                          wb.DocumentText = ChatView.BuildChatPage()
                                          ' The saved HTML is reinserted only if a body exists
                                          ' after WaitReady.
                                          ChatView.WaitReady(wb, 3000)
                                          If wb.Document IsNot Nothing AndAlso wb.Document.Body IsNot Nothing Then
                                              wb.Document.Body.InnerHtml = kv.Value
                                              ChatView.ScrollToBottom(wb, Nothing)
                                          End If
                                      Catch

                                      End Try
                                  Next
                              End Sub)
        Catch
        End Try
    End Sub
#End Region
#Region "내재화"
    ' ---- 떼어내기/접기 상태와 위치·넓이를 레지스트리에 저장하고 복원한다 ----
    ' (본 창이 보인 뒤 Shown에서 적용).
    Private Sub Form_Shown(sender As Object, e As EventArgs)
        If mRestored Then Return
        mRestored = True
        Try
            ' Skips the restore if the form is already gone or hidden.
            If mForm.IsDisposed OrElse Not mForm.Visible Then Return
            Using hk = Registry.CurrentUser.OpenSubKey(RegPath)
                If hk Is Nothing Then Return
                ' 저장된 떠 있는 창 영역(너무 작으면 무시).
                Dim b = ParseRect(TryCast(hk.GetValue(mKey & "_Bounds"), String))
                If Not b.IsEmpty Then mLastFloatBounds = b
                Dim wVal As Integer = 0
                ' The saved width is used only if it parses and is at least 150.
                If Integer.TryParse(CStr(hk.GetValue(mKey & "_Width", "")), wVal) AndAlso wVal >= 150 Then mExpandedWidth = wVal
                ' Floating takes priority over collapsed. mLastFloatBounds is already loaded, so
                ' Undock(False) places the window at its saved rect through KeepOnScreen.
                If CStr(hk.GetValue(mKey & "_Float", "0")) = "1" Then
                    Undock(False)
                ElseIf CStr(hk.GetValue(mKey & "_Collapsed", "0")) = "1" Then
                    ' Collapse keeps the host width as the width to expand to, so the saved one is
                    ' put on the host first.
                    mHost.Width = mExpandedWidth
                    Collapse()    ' 접어 둔 상태로 되돌리기
                End If
            End Using
        Catch
        End Try
    End Sub

    Private Sub Form_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' 떼어내기/접기 상태, 넓이, 떠 있는 창 영역을 저장한다.
        RememberFloatBounds()
        Try
            Using hk = Registry.CurrentUser.CreateSubKey(RegPath)
                hk.SetValue(mKey & "_Float", If(IsFloating, "1", "0"))
                ' Collapsed is saved only when not floating, matching the rule that Collapse
                ' refuses while floating.
                hk.SetValue(mKey & "_Collapsed", If(mCollapsed AndAlso Not IsFloating, "1", "0"))
                ' Uses ExpandedWidth rather than the host width, so a collapsed panel saves its
                ' full width instead of 26.
                hk.SetValue(mKey & "_Width", ExpandedWidth.ToString())
                If Not mLastFloatBounds.IsEmpty Then
                    With mLastFloatBounds
                        ' Stored as comma-separated X,Y,Width,Height, the format ParseRect reads
                        ' back.
                        hk.SetValue(mKey & "_Bounds", $"{.X},{.Y},{.Width},{.Height}")
                    End With
                End If
            End Using
        Catch
        End Try
        Try
            ' The hint and tooltip are disposed here with the main form.
            If mHint IsNot Nothing Then mHint.Dispose()
            mTip.Dispose()
        Catch

        End Try
    End Sub

    Private Sub RememberFloatBounds()
        Try
            If IsFloating Then
                ' When the float is maximized or minimized, RestoreBounds gives its normal-state
                ' rect so that rect is saved instead.
                mLastFloatBounds = If(mFloat.WindowState = FormWindowState.Normal, mFloat.Bounds, mFloat.RestoreBounds)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Needs exactly four integer fields. Example: "10, 20, 400, 500" parses because fields are
    ''' trimmed, while "10,20,50,500" gives Empty since width is under 100.
    ''' </summary>
    Private Shared Function ParseRect(s As String) As Rectangle
        If String.IsNullOrEmpty(s) Then Return Rectangle.Empty
        Dim p = s.Split(","c)
        If p.Length <> 4 Then Return Rectangle.Empty
        Dim v(3) As Integer
        For i As Integer = 0 To 3
            If Not Integer.TryParse(p(i).Trim(), v(i)) Then Return Rectangle.Empty
        Next
        If v(2) < 100 OrElse v(3) < 100 Then Return Rectangle.Empty
        Return New Rectangle(v(0), v(1), v(2), v(3))
    End Function
#End Region
#Region "PLACE data"
    ''' <summary>
    ''' If the rect's title bar is off-screen (e.g. disconnected monitor),
    ''' pull it back to center of the owner form's screen.
    ''' We keep at least ~100px visible so the window header is grabbable.
    ''' </summary>
    Private Function KeepOnScreen(r As Rectangle) As Rectangle
        Try
            ' Only a 30 px band at the top of the rect is tested, standing for the caption.
            Dim head As New Rectangle(r.X, r.Y, r.Width, 30)
            ' Any screen that substantially holds our top-left (title bar)
            For Each s In Screen.AllScreens
                Dim inter = Rectangle.Intersect(s.WorkingArea, head)
                ' A screen qualifies if its working area overlaps that band by at least 100x20.
                ' Example: a 400 wide rect at x = -350 on a screen starting at 0 overlaps 50 px
                ' and fails.
                If inter.Width >= 100 AndAlso inter.Height >= 20 Then
                    ' Also shrink if larger than that screen.
                    Dim wa = s.WorkingArea
                    ' Only shrinks to fit; the position is kept.
                    If r.Width > wa.Width OrElse r.Height > wa.Height Then
                        r.Size = New Size(Math.Min(r.Width, wa.Width), Math.Min(r.Height, wa.Height))
                    End If
                    Return r
                End If
            Next
            ' Nowhere good — recenter on the owner.
            Dim wa2 = Screen.FromControl(mForm).WorkingArea
            ' No screen qualified, so the size is clamped to the owner's screen and the rect is
            ' centered in its working area.
            r.Size = New Size(Math.Min(r.Width, wa2.Width), Math.Min(r.Height, wa2.Height))
            r.Location = New Point(wa2.X + (wa2.Width - r.Width) \ 2,
                                   wa2.Y + (wa2.Height - r.Height) \ 2)
        Catch
        End Try
        Return r
    End Function

#End Region

#End Region

#Region "Floating window form"

    ' 떼어낸 내용을 담는 창. 이동을 추적해 도킹 미리보기를 띄우고,
    ' X 버튼은 다시 붙이기로 돌린다.
    Private Class FloatForm
        Inherits Form
        ''' <summary>
        ''' The ChatDock that receives move and closing notifications.
        ''' </summary>
        Private ReadOnly mOwner As ChatDock
        ' "움직이는 중" 상태 — WM_MOVING~WM_EXITSIZEMOVE 사이(창 이동 중).
        Private mMoving As Boolean
        Public Sub New(owner As ChatDock)
            mOwner = owner
            FormBorderStyle = FormBorderStyle.Sizable
            ShowInTaskbar = False
            ' Only maximize is offered. The minimum size sets how small the user can make the
            ' window.
            MinimizeBox = False : MaximizeBox = True
            MinimumSize = New Size(260, 320)
            KeyPreview = False
        End Sub

        ''' <summary>
        ''' Set by DockBack just before it closes the form. Otherwise a user close is turned into a
        ''' dock-back.
        ''' </summary>
        Friend AllowClose As Boolean

        ' Low-level window messages: track the moving state and drive the dock hint.
        Private Const WM_MOVING = &H216 ' 534 — 창을 옮기는 중
        Private Const WM_ENTERSIZEMOVE = &H231 ' 561
        Private Const WM_EXITSIZEMOVE = &H232 ' 562
        Protected Overrides Sub WndProc(ByRef m As Message)
            Select Case m.Msg
                ' Entering a move or resize loop resets the flag. Only WM_MOVING sets it, so a
                ' pure resize ends without dock checks.
                Case WM_ENTERSIZEMOVE
                    mMoving = False
                Case WM_MOVING
                    mMoving = True
                    mOwner.OnFloatMoving()
                Case WM_EXITSIZEMOVE
                    If mMoving Then
                        mMoving = False
                        mOwner.OnFloatMoveEnd()
                    End If
            End Select
            ' Base handling runs for every message so normal moving and sizing still happen.
            MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' The owner may cancel before the base class raises FormClosing to other handlers.
            mOwner.OnFloatClosing(e, AllowClose)
            MyBase.OnFormClosing(e)
        End Sub
    End Class
#End Region
End Class
