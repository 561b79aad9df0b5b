' Lets the user pick part of the screen and returns it as a cropped image. ShowMenu opens a
' two-item menu, and the chosen item posts the caller's callback with a flag for hiding the owner.
' Capture copies the whole virtual screen into one bitmap, optionally with the owner made
' transparent. It then shows SelectForm over that frozen image, and crops and returns the dragged
' rectangle. SelectForm's client coordinates equal bitmap pixels, and the crop relies on that.
Imports System.Drawing.Drawing2D

Public NotInheritable Class RegionCapture
    ' 화면 일부를 사각형으로 골라 잘라 내고 클립보드에도 올린다(보내기는 호출한 쪽이).

    ' anchor의 아래에 메뉴를 띄운다.
    Public Shared Sub ShowMenu(anchor As Control, capture As Action(Of Boolean))
        If anchor Is Nothing Then Return
        ShowMenuAt(anchor, New Point(0, anchor.Height), capture)
    End Sub
    ' 도구줄 버튼(ToolStripItem) 아래로 — 메뉴는 그 도구줄에 붙인다.
    Public Shared Sub ShowMenu(item As ToolStripItem, capture As Action(Of Boolean))
        If item Is Nothing OrElse item.Owner Is Nothing Then Return
        ' Item bounds are relative to the owning tool strip, so they serve directly as the menu
        ' position on that strip.
        ShowMenuAt(item.Owner, New Point(item.Bounds.Left, item.Bounds.Bottom), capture)
    End Sub

    Private Shared Sub ShowMenuAt(anchor As Control, pt As Point, capture As Action(Of Boolean))
        Dim menu As New ContextMenuStrip With {.ShowImageMargin = False, .Font = ChatView.PillFont(9.5F, False)}
        Dim go = Sub(hideOwner As Boolean)
                     ' BeginInvoke defers the capture until the click handling has returned.
                     ' DoEvents and the 150 ms pause then give the closing menu time to leave the
                     ' screen before the screenshot. Exceptions from the callback are swallowed.
                     anchor.BeginInvoke(New Action(Sub()
                                                       Try
                                                           Application.DoEvents()
                                                           Threading.Thread.Sleep(150)
                                                           capture(hideOwner)
                                                       Catch
                                                       End Try
                                                   End Sub))
                 End Sub
        Dim itemHide = New ToolStripMenuItem("현재 창 숨기고 캡처")
        Dim itemKeep = New ToolStripMenuItem("현재 창 유지하면서 캡처")
        AddHandler itemHide.Click, Sub() go.Invoke(True)
        AddHandler itemKeep.Click, Sub() go.Invoke(False)
        menu.Items.Add(itemHide)
        menu.Items.Add(itemKeep)
        ' 닫히면 메뉴를 스스로 정리한다.
        AddHandler menu.Closed, Sub() anchor.BeginInvoke(New Action(Sub() menu.Dispose()))
        ' The Closed handler above posts the disposal instead of doing it inline, so the menu is
        ' not disposed inside its own event.
        ChatView.StyleMenu(menu)
        menu.Show(anchor, pt)
    End Sub

    Public Shared Function Capture(owner As Form, hideOwner As Boolean, Optional stillLinked As Func(Of Boolean) = Nothing) As Image
        ' 화면 전체를 찍고 → 범위를 고르게 한 뒤 → 고른 영역으로 잘라 돌려준다.
        ' hideOwner면 찍는 동안 owner를 투명하게 해 화면에 안 찍히게 하고, 끝나면 되돌린다.
        ' stillLinked가 False를 돌려주면 선택창을 닫고 취소한다.
        Dim savedOpacity = 1.0
        Dim shot As Bitmap = Nothing
        ' VirtualScreen spans all monitors and can start at negative coordinates, e.g. X = -1920
        ' with a monitor left of the primary. Copying it to bitmap point (0,0) makes bitmap pixel
        ' = screen point minus vs.Location.
        Dim vs = SystemInformation.VirtualScreen
        Try
            If hideOwner AndAlso owner IsNot Nothing Then
                savedOpacity = owner.Opacity
                ' Opacity 0 hides the owner without closing it. Refresh, DoEvents and the 220 ms
                ' pause let the screen update before the copy.
                owner.Opacity = 0
                owner.Refresh()
                Application.DoEvents()
                Threading.Thread.Sleep(220)
            End If
            shot = New Bitmap(vs.Width, vs.Height, Imaging.PixelFormat.Format32bppRgb)
            Using g = Graphics.FromImage(shot)
                g.CopyFromScreen(vs.Location, Point.Empty, vs.Size, CopyPixelOperation.SourceCopy)
            End Using
        Catch
            ' A failed copy frees the bitmap and makes Capture return Nothing; the Finally
            ' restores the opacity either way.
            If shot IsNot Nothing Then shot.Dispose()
            shot = Nothing
        Finally
            If hideOwner AndAlso owner IsNot Nothing Then
                Try : owner.Opacity = savedOpacity : Catch : End Try
            End If
        End Try
        If shot Is Nothing Then Return Nothing

        Try
            Using f As New SelectForm(shot, vs, stillLinked)
                f.ShowDialog()
                ' Esc, right-click and a lost link all leave Selection empty, so they end here
                ' with Nothing, as does any selection under 4 pixels on a side.
                If f.Selection.Width < 4 OrElse f.Selection.Height < 4 Then Return Nothing '취소
                Dim cropped = New Bitmap(f.Selection.Width, f.Selection.Height)
                Using g = Graphics.FromImage(cropped)
                    ' The source rectangle is in bitmap pixels, which match SelectForm client
                    ' coordinates because the form sits exactly on the virtual screen.
                    g.DrawImage(shot, New Rectangle(0, 0, cropped.Width, cropped.Height), f.Selection, GraphicsUnit.Pixel)
                End Using
                ' 돌려주기 전에 클립보드에도 올린다(바로 붙여넣을 수 있게).
                Try : Clipboard.SetImage(cropped) : Catch : End Try
                Return cropped
            End Using
        Finally
            ' Finally runs on every path after the screenshot, including the cancel return, so the
            ' bitmap is freed and the owner reactivated each time.
            shot.Dispose()
            ' 캡처가 끝났으니 owner를 다시 앞으로 가져온다.
            Try
                If owner IsNot Nothing AndAlso Not owner.IsDisposed Then owner.Activate()
            Catch
            End Try
        End Try
    End Function

    Private NotInheritable Class SelectForm : Inherits Form
        ' 전 화면을 덮고, 드래그한 사각형을 그 밝기 그대로 보여준다(나머지만 어둡게).
        ' 마우스를 떼면(4픽셀 이상이면) 바로 확정 — 따로 누를 것 없이 캡처 끝.
        Private ReadOnly mShot As Bitmap
        Private mStart As Point
        Private mDragging As Boolean
        ''' <summary>
        ''' (-1,-1) means no cursor position yet; InvalidateCross and OnPaint skip the crosshair for
        ''' it.
        ''' </summary>
        Private mMouse As New Point(-1, -1)
        ''' <summary>
        ''' Public so Capture can read it after ShowDialog; it is held in bitmap coordinates.
        ''' </summary>
        Public Selection As Rectangle
        Private ReadOnly mLinked As Func(Of Boolean)
        Private mCheck As Timer

        Public Sub New(shot As Bitmap, vs As Rectangle, Optional stillLinked As Func(Of Boolean) = Nothing)
            mShot = shot
            mLinked = stillLinked
            If stillLinked IsNot Nothing Then
                ' Tick is the Windows Forms timer event, so it runs on the UI thread and may call
                ' Close directly; it polls the callback every 400 ms.
                mCheck = New Timer With {.Interval = 400}
                AddHandler mCheck.Tick, Sub()
                                            Dim linked = True
                                            Try
                                                linked = mLinked() '엮인 대상이 아직 있는지
                                            Catch
                                                linked = False '확인이 실패하면 끊긴 것으로 본다
                                            End Try
                                            If Not linked Then
                                                '엮임이 끊겼다 — 선택을 취소하고 닫는다.
                                                mCheck.Stop()
                                                mDragging = False
                                                Selection = Rectangle.Empty
                                                Close()
                                            End If
                                        End Sub
                mCheck.Start()
            End If
            FormBorderStyle = FormBorderStyle.None
            StartPosition = FormStartPosition.Manual
            ' Borderless and placed on the virtual-screen rectangle, so client (0,0) is the
            ' top-left of the screenshot; AutoScaleMode None keeps scaling from resizing it.
            Bounds = vs
            ShowInTaskbar = False
            TopMost = True
            KeyPreview = True
            Cursor = Cursors.Cross
            DoubleBuffered = True
            AutoScaleMode = AutoScaleMode.None
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ' Activation gives the form keyboard focus, so Esc works without a click first.
            Activate()
            ' 처음부터 커서 위치에 십자선을 그린다.
            Try
                mMouse = PointToClient(Cursor.Position)
                Invalidate()
            Catch
            End Try
        End Sub

        ' 십자선이 지나가는 자리(두께 5)만 다시 칠한다.
        Private Sub InvalidateCross(p As Point)
            If p.X < 0 AndAlso p.Y < 0 Then Return
            ' Two 5-pixel strips centred on the point: rows p.Y-2 to p.Y+2 across the width, and
            ' columns p.X-2 to p.X+2 down the height.
            Invalidate(New Rectangle(0, p.Y - 2, ClientSize.Width, 5))
            Invalidate(New Rectangle(p.X - 2, 0, 5, ClientSize.Height))
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            ' The frozen screenshot is drawn unscaled, which lines up with the screen because the
            ' form covers exactly the captured area.
            g.DrawImageUnscaled(mShot, 0, 0)
            Using dim0 As New SolidBrush(Color.FromArgb(110, 0, 0, 0))
                If Selection.Width > 0 AndAlso Selection.Height > 0 Then
                    ' 선택 밖만 어둡게
                    Using reg As New Region(ClientRectangle)
                        reg.Exclude(Selection)
                        g.FillRegion(dim0, reg)
                    End Using
                    Using p As New Pen(Color.FromArgb(37, 99, 235), 2)
                        ' Width and height minus 1, because DrawRectangle covers one extra pixel
                        ' to the right and bottom.
                        g.DrawRectangle(p, Selection.X, Selection.Y, Selection.Width - 1, Selection.Height - 1)
                    End Using
                    '크기 표시
                    Dim sz = Selection.Width & " × " & Selection.Height
                    Using f As New Font("맑은 고딕", 9, FontStyle.Bold)
                        Dim sml = g.MeasureString(sz, f)
                        ' The label sits above the selection when there is room; Top = 10, for
                        ' example, puts it at Bottom + 4 instead.
                        Dim ty = If(Selection.Top > 24, Selection.Top - 22, Selection.Bottom + 4)
                        Using b As New SolidBrush(Color.FromArgb(37, 99, 235))
                            g.FillRectangle(b, Selection.Left, ty, sml.Width + 8, 20)
                        End Using
                        g.DrawString(sz, f, Brushes.White, Selection.Left + 4, ty + 2)
                    End Using
                Else
                    g.FillRectangle(dim0, ClientRectangle)
                End If
            End Using
            ' 안내 — 주화면 가운데 위쪽에 띄운다.
            Dim hint = "보낼 부분을 마우스로 끌어 고르세요.   (Esc 또는 오른쪽 단추: 취소)"
            Using f As New Font("맑은 고딕", 11, FontStyle.Bold)
                Dim wa = Screen.PrimaryScreen.Bounds
                ' Converts the primary-screen bounds to form coordinates; with the form at X =
                ' -1920, the primary's left edge lands at client X 1920.
                wa.Offset(-Bounds.X, -Bounds.Y)
                Dim sml = g.MeasureString(hint, f)
                Dim bub As New RectangleF(wa.Left + (wa.Width - sml.Width) / 2 - 14, wa.Top + 24, sml.Width + 28, sml.Height + 14)
                Using bb As New SolidBrush(Color.FromArgb(220, 17, 24, 39))
                    g.FillRectangle(bb, bub)
                End Using
                g.DrawString(hint, f, Brushes.White, bub.Left + 14, bub.Top + 7)
            End Using
            ' 십자선 — 항상 맨 위에 그린다
            If mMouse.X >= 0 OrElse mMouse.Y >= 0 Then
                ' 흰 선 위에 검은 점선을 겹쳐 어떤 배경에서도 보이게 한다.
                Using p As New Pen(Color.White, 1), dark As New Pen(Color.Black, 1)
                    dark.DashStyle = DashStyle.Dash
                    g.DrawLine(p, 0, mMouse.Y, ClientSize.Width, mMouse.Y)
                    g.DrawLine(p, mMouse.X, 0, mMouse.X, ClientSize.Height)
                    g.DrawLine(dark, 0, mMouse.Y, ClientSize.Width, mMouse.Y)
                    g.DrawLine(dark, mMouse.X, 0, mMouse.X, ClientSize.Height)
                End Using
            End If
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If e.Button = MouseButtons.Right Then
                Selection = Rectangle.Empty : Close() : Return '오른쪽 단추 = 취소
            End If
            If e.Button = MouseButtons.Left Then
                mStart = e.Location : mDragging = True : Selection = Rectangle.Empty : Invalidate()
            End If
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            Dim old = mMouse
            mMouse = e.Location
            If mDragging Then
                ' 드래그 중엔 전면을 다시 칠한다. 아니면 옛 자리·새 자리 십자선만 칠한다.
                Selection = Rectangle.FromLTRB(Math.Min(mStart.X, e.X), Math.Min(mStart.Y, e.Y),
                                               Math.Max(mStart.X, e.X), Math.Max(mStart.Y, e.Y))
                ' The Min and Max above allow a drag in any direction: start (300,200) with mouse
                ' (100,50) gives X 100, Y 50, 200 × 150. Selection is a field, so Intersect clips
                ' it to the bitmap in place.
                Selection.Intersect(New Rectangle(0, 0, mShot.Width, mShot.Height))
                Invalidate()
            Else
                InvalidateCross(old)
                InvalidateCross(mMouse)
            End If
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If e.Button = MouseButtons.Left AndAlso mDragging Then
                mDragging = False
                ' A smaller drag keeps the form open for another try, and the next left press
                ' clears the old selection.
                If Selection.Width >= 4 AndAlso Selection.Height >= 4 Then Close()
            End If
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            ' Stops polling on every close path, including Esc, right-click and a finished drag.
            If mCheck IsNot Nothing Then mCheck.Stop() : mCheck.Dispose() : mCheck = Nothing
            MyBase.OnFormClosed(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            If e.KeyCode = Keys.Escape Then
                Selection = Rectangle.Empty : Close()
            End If
        End Sub
    End Class
End Class
