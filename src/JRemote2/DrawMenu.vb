' Attaches a drawing drop-down menu to an existing toolbar button and routes the menu's choices to
' a JRemoteViewer2. The constructor hooks the button's Click and the viewer's DrawModeChanged, and
' Dispose unhooks both. Each click builds a new menu from the viewer's current CanDraw, DrawMode,
' DrawTool and DrawColor, so checks and labels are always current. AddButtonLeftOf can create the
' button to attach to, copying the look of an existing one.
Imports System.Drawing.Drawing2D

Namespace JRemote2
''' <summary>
''' 툴바 버튼에 붙는 '화면 그리기' 드롭다운 메뉴.
''' 그리기 시작/끝내기 토글, 도구 선택(동그라미/화살표/펜), 색상 선택, 모두 지우기를 제공합니다.
''' 버튼에 대한 Click 핸들러(드롭다운)를 소유하며, 다른 경로에서
''' <see cref="JRemoteViewer2.DrawMode"/>가 바뀌더라도 버튼의 외형이 따라가도록
''' <see cref="JRemoteViewer2.DrawModeChanged"/>도 구독합니다.
''' </summary>
Public NotInheritable Class DrawMenu
    Implements IDisposable

    Private ReadOnly mButton As Control
    Private ReadOnly mViewer As JRemoteViewer2
    Private ReadOnly mBaseText As String

    Public Sub New(ByVal button As Control, ByVal viewer As JRemoteViewer2)
        mButton = button
        mViewer = viewer
        ' The original text is saved here so it can be put back when drawing mode turns off.
        mBaseText = button.Text          '버튼의 평소 문구
        AddHandler mButton.Click, AddressOf Button_Click
        AddHandler mViewer.DrawModeChanged, AddressOf Viewer_DrawModeChanged
    End Sub

    ''' <summary>
    ''' <paramref name="template"/>과 같은 형식의 새 버튼을 코드로 만들어 template 왼쪽에 붙입니다.
    ''' 모양이 기존 버튼과 맞도록 <paramref name="template"/>의 외형 속성을 복사합니다.
    ''' </summary>
    Public Shared Function AddButtonLeftOf(ByVal template As Control, ByVal text As String) As Control
        ' The button is created from the template's runtime type, so it is the same control class.
        ' Width is the text width plus 34px of room.
        Dim btn As Control = CType(Activator.CreateInstance(template.GetType()), Control)
        btn.Font = template.Font
        btn.Dock = template.Dock
        btn.Height = template.Height
        btn.Text = text
        btn.TabStop = False
        btn.Width = TextRenderer.MeasureText(text, template.Font).Width + 34
        ' These properties are set through late binding. If the template's type has none of them,
        ' the exception is ignored and the new button keeps its defaults.
        Try
            CType(btn, Object).VisualStyle = CType(template, Object).VisualStyle
            CType(btn, Object).VisualStyleBaseStyle = CType(template, Object).VisualStyleBaseStyle
            CType(btn, Object).UseVisualStyleBackColor = CType(template, Object).UseVisualStyleBackColor
        Catch ex As Exception
        End Try
        Dim parent As Control = template.Parent
        parent.Controls.Add(btn)
        ' Giving the new button the template's child index places it ahead of the template in
        ' z-order. Docking then lays it out next to the template on the shared Dock side.
        parent.Controls.SetChildIndex(btn, parent.Controls.GetChildIndex(template))
        Return btn
    End Function

    Private Sub Viewer_DrawModeChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' The text and colour always follow DrawMode, whether the change came from this menu
            ' or from anywhere else. Any exception is ignored, and the button keeps its previous
            ' look.
            mButton.Text = If(mViewer.DrawMode, "그리는 중 ▾", mBaseText)
            mButton.ForeColor = If(mViewer.DrawMode,
                Color.FromArgb(200, 30, 30), SystemColors.ControlText)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim menu As New ContextMenuStrip()
        ' The strip does not dispose the fonts given to it, so they go with it when it closes.
        Dim menuFont As New Font("맑은 고딕", 9.5!), boldFont As New Font("맑은 고딕", 9.5!, FontStyle.Bold)
        menu.Font = menuFont

        ' When drawing is unavailable, the menu holds only one disabled line, whose text depends
        ' on whether a remote connection exists.
        If Not mViewer.CanDraw Then
            ' 그릴 수 없는 상태(연결 전, 또는 상대 프로그램이 예전 판)면 안내 문구만 보여줍니다.
            Dim why As String = If(mViewer.IsRemoteConnected,
                "상대 프로그램이 예전 판이라 화면 그리기를 쓸 수 없습니다.", "연결된 뒤에 쓸 수 있습니다.")
            menu.Items.Add(New ToolStripMenuItem(why) With {.Enabled = False})
        Else
            Dim draw As New ToolStripMenuItem(If(mViewer.DrawMode, "그리기 끝내기 (다시 마우스로 조작)", "그리기 시작 (마우스로 그림)")) With {
                .Font = boldFont}
            AddHandler draw.Click, Sub()
                                       mViewer.DrawMode = Not mViewer.DrawMode
                                   End Sub
            menu.Items.Add(draw)
            menu.Items.Add(New ToolStripSeparator())

            Dim tools As Tuple(Of String, DrawTool)() = {
                Tuple.Create("동그라미", DrawTool.Circle),
                Tuple.Create("화살표", DrawTool.Arrow),
                Tuple.Create("펜 (자유롭게)", DrawTool.Pen)}
            For Each t In tools
                ' Each handler captures its own tuple, so each item sets its own tool.
                Dim tol As Tuple(Of String, DrawTool) = t
                Dim item As New ToolStripMenuItem(tol.Item1) With {.Checked = (mViewer.DrawTool = tol.Item2)}
                AddHandler item.Click, Sub()
                                           mViewer.DrawTool = tol.Item2
                                           mViewer.DrawMode = True   '도구를 고르면 바로 그리기 상태로
                                       End Sub
                menu.Items.Add(item)
            Next

            menu.Items.Add(New ToolStripSeparator())

            Dim colors As Tuple(Of String, Color)() = {
                Tuple.Create("빨강", Color.FromArgb(235, 30, 30)),
                Tuple.Create("파랑", Color.FromArgb(37, 99, 235)),
                Tuple.Create("초록", Color.FromArgb(22, 163, 74))}
            For Each c In colors
                Dim col As Tuple(Of String, Color) = c
                ' Colours are compared by ARGB value, so a stored colour matches a swatch with the
                ' same channels however it was created.
                Dim item As New ToolStripMenuItem(col.Item1) With {.Checked = (mViewer.DrawColor.ToArgb() = col.Item2.ToArgb())}
                Using sw As New Bitmap(14, 14)
                    Using g As Graphics = Graphics.FromImage(sw)
                        g.SmoothingMode = SmoothingMode.AntiAlias
                        Using br As New SolidBrush(col.Item2)
                            g.FillEllipse(br, 1, 1, 12, 12)
                        End Using
                    End Using
                    ' A copy goes to the menu item because the original bitmap is disposed when
                    ' the Using block ends.
                    item.Image = CType(sw.Clone(), Image)
                End Using
                AddHandler item.Click, Sub()
                                           mViewer.DrawColor = col.Item2
                                           mViewer.DrawMode = True
                                       End Sub
                menu.Items.Add(item)
            Next

            menu.Items.Add(New ToolStripSeparator())

            Dim clearItem As New ToolStripMenuItem("그린 것 모두 지우기")
            AddHandler clearItem.Click, Sub()
                                            mViewer.ClearDrawing()
                                        End Sub
            menu.Items.Add(clearItem)
        End If

        ' Disposal is posted to the button's message queue, so the strip is not disposed while it
        ' is still raising its own Closed event.
        AddHandler menu.Closed, Sub(s As Object, ee As ToolStripDropDownClosedEventArgs)
                                    mButton.BeginInvoke(New Action(Sub()
                                                                       menu.Dispose()
                                                                       menuFont.Dispose()
                                                                       boldFont.Dispose()
                                                                   End Sub))
                                End Sub
        menu.Show(mButton, New Point(0, mButton.Height))
    End Sub

    ''' <summary>
    ''' Only the two event handlers are removed. The button and the viewer are left to their owners.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            RemoveHandler mButton.Click, AddressOf Button_Click
            RemoveHandler mViewer.DrawModeChanged, AddressOf Viewer_DrawModeChanged
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
