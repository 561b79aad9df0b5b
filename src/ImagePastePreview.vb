' Shows a pasted or dropped picture in a bordered panel placed just above the chat input, where it
' can be sent or dismissed. The panel is added directly to the input's form. ShowFor closes every
' preview already on that form, copies the image and builds a new panel sized from it, and the
' form's and input's Resize events keep it in place. Sending goes through the caller's callback,
' and only a True result closes the panel; DoSend then hands any typed text to the enclosing
' ChatComposer. CloseMe is the single exit: it hides the panel, unhooks events, repaints the area
' beneath, and defers removal and disposal of the panel and its image copy.
Imports System.Runtime.InteropServices

''' <summary>
''' 그림을 붙여넣거나 드롭했을 때, 입력창 위에 확대 미리보기를 띄우는 오버레이.
''' 입력창 바로 위에 파란 테두리 패널로 표시되며, [이미지 보내기] 또는 [취소]를 고름.
''' 입력 중 텍스트가 있어도 함께 전송됩니다 (채팅/어르신콜 콜백에서 공용).
''' 다크 모드 토글은 호스트가 미리보기 생성 전에 <see cref="Dark"/>를 설정해 줍니다.
''' </summary>
Public Class ImagePastePreview
    Inherits Panel

    Private Const Pad As Integer = 12
    Private Const HeadH As Integer = 30
    Private Const MaxPicW As Integer = 380
    Private Const MaxPicH As Integer = 240

    ''' <summary>
    ''' The constructor reads this once into mDark, so changing it affects only previews created
    ''' afterwards.
    ''' </summary>
    Public Shared Property Dark As Boolean

    Private ReadOnly mDark As Boolean
    Private ReadOnly mForm As Form
    Private ReadOnly mInput As Control
    Private ReadOnly mSend As Func(Of Image, Boolean)
    Private mImg As Image
    Private ReadOnly pic As PictureBox
    Private ReadOnly btnSend As Button
    Private ReadOnly btnCancel As Button
    ''' <summary>
    ''' Set by the first CloseMe call. It stops a second close, any placement after close, and
    ''' sending from a closed preview.
    ''' </summary>
    Private mClosed As Boolean

    Private Shared ReadOnly Accent As Color = Color.FromArgb(37, 99, 235)
    Private Shared ReadOnly HeadBackLight As Color = Color.FromArgb(232, 240, 254)
    Private Shared ReadOnly HeadBackDark As Color = Color.FromArgb(30, 41, 66)

    Private ReadOnly Property HeadBack As Color
        Get
            Return If(mDark, HeadBackDark, HeadBackLight)
        End Get
    End Property

    ''' <summary>이 입력창 위에 미리보기를 띄움. (이미 띄워져 있으면 교체)</summary>
    Public Shared Sub ShowFor(input As Control, img As Image, send As Func(Of Image, Boolean))
        If input Is Nothing OrElse img Is Nothing OrElse send Is Nothing Then Return
        Dim form As Form = input.FindForm()
        If form Is Nothing Then Return
        ' Previews are collected before any is closed, because closing can remove a panel from the
        ' collection being enumerated. Every preview on the form is replaced, whichever input it
        ' belongs to.
        Dim olds As New List(Of ImagePastePreview)()
        For Each c As Control In form.Controls
            Dim p = TryCast(c, ImagePastePreview)
            If p IsNot Nothing Then olds.Add(p)
        Next
        For Each p As ImagePastePreview In olds
            p.CloseMe(False)
        Next
        ' If the copy fails, the old previews are already closed and no new one appears. Only this
        ' copy is disposed later; the caller's image is left alone.
        Dim safe As Image
        Try
            safe = New Bitmap(img)   ' 클립보드 원본 수명과 분리
        Catch
            Return
        End Try
        Dim preview As New ImagePastePreview(form, input, safe, send)
        form.Controls.Add(preview)
        ' Place runs after the panel is added to the form, because it converts coordinates through
        ' the form and uses the final Size.
        preview.Place()
        preview.BringToFront()
        preview.btnSend.Select()
    End Sub

    Private Sub New(f As Form, input As Control, img As Image, send As Func(Of Image, Boolean))
        mDark = Dark
        mForm = f
        mInput = input
        mImg = img
        mSend = send
        DoubleBuffered = True
        BackColor = If(mDark, Color.FromArgb(24, 28, 35), Color.White)
        Font = ChatView.PillFont(9.5F, False)

        ' The scale is the smaller of the width and height ratios, capped at 1. For example, a
        ' 1000 × 500 image gives min(0.38, 0.48) = 0.38, so it shows at 380 × 190, while a 100 ×
        ' 50 image keeps scale 1. Max(1, …) avoids division by zero.
        Dim scale As Double = Math.Min(1.0, Math.Min(MaxPicW / Math.Max(1, img.Width),
                                                    MaxPicH / Math.Max(1, img.Height)))
        ' Floors of 40 wide and 30 high keep tiny images visible, and the panel is at least 320
        ' wide so the header and both buttons fit.
        Dim dw As Integer = Math.Max(40, CInt(img.Width * scale))
        Dim dh As Integer = Math.Max(HeadH, CInt(img.Height * scale))
        Dim w As Integer = Math.Max(dw + Pad * 2, 320)
        ' The height stacks the 38-pixel header area, the picture, a 10-pixel gap, the 34-pixel
        ' button row and the bottom padding. For a 190-high picture that is 284, and the button
        ' top at Height − 46 falls right after the gap.
        Size = New Size(w, 38 + dh + 10 + 34 + Pad)

        ' The header width stops 28 pixels short on the right, leaving room for the close label at
        ' w − 34.
        Dim head As New Label() With {
            .AutoSize = False, .Location = New Point(Pad, 3), .Size = New Size(w - Pad * 2 - 28, 26),
            .TextAlign = ContentAlignment.MiddleLeft, .BackColor = HeadBack,
            .ForeColor = If(mDark, Color.FromArgb(191, 219, 254), Color.FromArgb(30, 58, 138)),
            .Font = ChatView.PillFont(9.5F, True),
            .Text = "붙여넣은 그림 미리보기   " & img.Width & " × " & img.Height}
        Dim closeBtn As New Label() With {
            .AutoSize = False, .Size = New Size(24, 24), .Location = New Point(w - Pad - 22, 4),
            .Text = "✕", .TextAlign = ContentAlignment.MiddleCenter, .BackColor = HeadBack,
            .ForeColor = If(mDark, Color.FromArgb(203, 213, 225), Color.FromArgb(75, 85, 99)),
            .Cursor = Cursors.Hand}
        AddHandler closeBtn.Click, Sub() CloseMe(True)

        pic = New PictureBox() With {
            .Location = New Point((w - dw) \ 2, 38), .Size = New Size(dw, dh), .SizeMode = PictureBoxSizeMode.Zoom,
            .Image = img, .BackColor = If(mDark, Color.FromArgb(30, 34, 42), Color.FromArgb(248, 250, 252))}

        btnCancel = New Button() With {.Text = "취소", .Size = New Size(72, 34), .FlatStyle = FlatStyle.Flat,
            .BackColor = If(mDark, Color.FromArgb(40, 46, 57), Color.White),
            .ForeColor = If(mDark, Color.FromArgb(226, 232, 240), SystemColors.ControlText)}
        btnCancel.FlatAppearance.BorderColor = If(mDark, Color.FromArgb(55, 63, 77), Color.FromArgb(209, 213, 219))
        btnCancel.Location = New Point(w - Pad - btnCancel.Width, Height - Pad - 34)

        btnSend = New Button() With {.Text = "이미지 보내기", .Size = New Size(120, 34),
            .FlatStyle = FlatStyle.Flat, .BackColor = Accent, .ForeColor = Color.White,
            .Font = ChatView.PillFont(9.5F, True)}
        btnSend.FlatAppearance.BorderSize = 0
        btnSend.Location = New Point(btnCancel.Left - 8 - btnSend.Width, btnCancel.Top)

        Dim hint As New Label() With {.AutoSize = True, .Location = New Point(Pad, btnCancel.Top + 9),
            .ForeColor = If(mDark, Color.FromArgb(148, 163, 184), Color.FromArgb(107, 114, 128)),
            .Text = "Esc: 취소"}

        AddHandler btnSend.Click, AddressOf DoSend
        AddHandler btnCancel.Click, Sub() CloseMe(True)

        Controls.Add(head)
        Controls.Add(closeBtn)
        Controls.Add(pic)
        Controls.Add(hint)
        Controls.Add(btnSend)
        Controls.Add(btnCancel)

        AddHandler mForm.Resize, AddressOf Owner_Resize
        AddHandler mInput.Resize, AddressOf Owner_Resize
    End Sub

    Private Sub Owner_Resize(sender As Object, e As EventArgs)
        If Not mClosed Then Place()
    End Sub

    Private Sub Place()
        Try
            ' Converting the input's bounds to screen coordinates and back into form client
            ' coordinates works however deeply the input is nested.
            Dim r As Rectangle = mForm.RectangleToClient(mInput.RectangleToScreen(mInput.ClientRectangle))
            ' The left edge follows the input but stays 4 pixels inside the form. For example, in
            ' a 600-wide form, a 320-wide panel over an input at x 300 goes to x 276. Vertically
            ' it sits 8 pixels above the input, or at y 4 when there is no room, where it overlaps
            ' the input.
            Dim x As Integer = Math.Max(4, Math.Min(r.Left, mForm.ClientSize.Width - Width - 4))
            Dim y As Integer = Math.Max(4, r.Top - Height - 8)
            Location = New Point(x, y)
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        Using hb As New SolidBrush(HeadBack)
            ' This 31-pixel band fills the full width behind the header and close labels, which
            ' lie within y 3–29 and share its color.
            g.FillRectangle(hb, 0, 0, Width, 31)
        End Using
        Using pen As New Pen(If(mDark, Color.FromArgb(55, 63, 77), Color.FromArgb(226, 232, 240)))
            g.DrawRectangle(pen, pic.Left - 1, pic.Top - 1, pic.Width + 1, pic.Height + 1)
        End Using
        Using band As New Pen(Accent, 2.0F)
            g.DrawRectangle(band, 1, 1, Width - 2, Height - 2)
        End Using
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Escape closes the panel while focus is on it or one of its buttons; ShowFor focuses the
        ' send button, so Enter sends.
        If keyData = Keys.Escape Then
            CloseMe(True)
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub DoSend(sender As Object, e As EventArgs)
        ' Typed text goes out only after the image was accepted, and by then SendImage has closed
        ' the panel and refocused the input.
        If SendImage() Then
            ' 입력 중 글이 있었다면 함께 전송
            Try
                If mInput IsNot Nothing AndAlso Not mInput.IsDisposed AndAlso mInput.Text.Trim().Length > 0 Then
                    Dim src As Control = mInput.Parent
                    ' This walks up from the input to the nearest ChatComposer; if none is found,
                    ' the typed text stays in the input.
                    While src IsNot Nothing AndAlso Not TypeOf src Is ChatComposer
                        src = src.Parent
                    End While
                    Dim comp As ChatComposer = TryCast(src, ChatComposer)
                    If comp IsNot Nothing Then comp.SendNow()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Function SendImage() As Boolean
        If mClosed OrElse mImg Is Nothing Then Return False
        Dim ok As Boolean = False
        Try
            ok = mSend(mImg)
        Catch ex As Exception
            ' 전송 실패 — 미리보기는 닫지 않는다
        End Try
        ' A False return is treated like an exception: the preview stays open with its image for
        ' another try or a cancel.
        If ok Then CloseMe(True)
        Return ok
    End Function

    ''' <summary>보내기 버튼을 거치지 않는 곳(트레이 쪽지 답장창 등)에서
    ''' 이 입력창에 달린 미리보기를 보냅니다. 전송 성공 시 닫음; 보낼 그림이 없으면 False.</summary>
    Public Shared Function SendPending(input As Control) As Boolean
        Try
            If input Is Nothing Then Return False
            Dim form As Form = input.FindForm()
            If form Is Nothing Then Return False
            For Each c As Control In form.Controls
                Dim p = TryCast(c, ImagePastePreview)
                ' Only an open preview attached to this exact input counts, and the first one
                ' found is sent.
                If p IsNot Nothing AndAlso Not p.mClosed AndAlso p.mInput Is input Then Return p.SendImage()
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    Private Sub CloseMe(focusInput As Boolean)
        If mClosed Then Return
        mClosed = True
        ' Screen bounds are captured before hiding, because the area to repaint can no longer be
        ' taken from the panel once it is removed.
        Dim ownerScreen As Rectangle = Rectangle.Empty
        Try
            ownerScreen = mForm.RectangleToScreen(Bounds)
        Catch ex As Exception
        End Try
        Visible = False
        RepaintUnder(mForm, ownerScreen)
        RemoveHandler mForm.Resize, AddressOf Owner_Resize
        RemoveHandler mInput.Resize, AddressOf Owner_Resize
        ' Removal and disposal are posted so they run after the current event has returned; that
        ' event is often a click on this panel's own button.
        Dim detach As New Action(Sub()
            Try
                If mForm IsNot Nothing AndAlso Not mForm.IsDisposed Then mForm.Controls.Remove(Me)
                ' The picture box is cleared before the image copy is disposed, so it never paints
                ' a disposed image.
                pic.Image = Nothing
                If mImg IsNot Nothing Then mImg.Dispose()
                mImg = Nothing
                Dispose()
            Catch ex As Exception
            End Try
            RepaintUnder(mForm, ownerScreen)
        End Sub)
        Try
            If mForm IsNot Nothing AndAlso mForm.IsHandleCreated AndAlso Not mForm.IsDisposed Then
                mForm.BeginInvoke(detach)
            Else
                ' Without a form handle the call cannot be posted, so cleanup runs at once; a
                ' failed post falls back to the same path.
                detach.Invoke()
            End If
        Catch ex As Exception
            detach.Invoke()
        End Try
        If focusInput Then
            Try
                ' ShowFor passes False when replacing a preview, since the new preview takes focus
                ' itself.
                If mInput IsNot Nothing AndAlso Not mInput.IsDisposed AndAlso mInput.CanSelect Then mInput.Select()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ' 부모폼을 실제로 다시 그립니다.
    ' 비동기 다시그리기 요청만으로는 사라진 오버레이 자리에 잔상이 남는 일이 있어,
    ' 즉시 한 번 그리고 350ms 간격으로 두 번 더 그립니다.
    Private Shared Sub RepaintUnder(f As Form, screenRect As Rectangle)
        If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return
        Dim paint As New Action(Sub()
            Try
                ' The form may close during the delayed repaints, so each run checks it again.
                If f.IsDisposed OrElse Not f.IsHandleCreated Then Return
                ' An empty rectangle means the bounds could not be captured, so the whole form and
                ' its children are invalidated.
                If screenRect.IsEmpty Then
                    f.Invalidate(True)
                Else
                    Dim r As Rectangle = f.RectangleToClient(screenRect)
                    r.Inflate(4, 4)
                    f.Invalidate(r, True)
                End If
                ' With a null rectangle and region the whole window is redrawn, and UPDATENOW
                ' makes the form, its frame and all child windows repaint before the call returns.
                RedrawWindow(f.Handle, IntPtr.Zero, IntPtr.Zero,
                             RDW_INVALIDATE Or RDW_ERASE Or RDW_ALLCHILDREN Or RDW_UPDATENOW Or RDW_FRAME)
            Catch ex As Exception
            End Try
        End Sub)
        paint.Invoke()
        Try
            Dim n As Integer = 0
            Dim tm As New System.Windows.Forms.Timer() With {.Interval = 350}
            AddHandler tm.Tick, Sub()
                ' The tick count stops and disposes the timer after the second tick, giving three
                ' paints in all over about 700 ms.
                n += 1
                paint.Invoke()
                If n >= 2 Then
                    tm.Stop()
                    tm.Dispose()
                End If
            End Sub
            tm.Start()
        Catch ex As Exception
        End Try
    End Sub

    <DllImport("user32.dll")>
    Private Shared Function RedrawWindow(hWnd As IntPtr, lprcUpdate As IntPtr, hrgnUpdate As IntPtr, flags As Integer) As Boolean
    End Function
    Private Const RDW_INVALIDATE As Integer = &H1
    Private Const RDW_ERASE As Integer = &H4
    Private Const RDW_ALLCHILDREN As Integer = &H80
    Private Const RDW_UPDATENOW As Integer = &H100
    Private Const RDW_FRAME As Integer = &H400

End Class
