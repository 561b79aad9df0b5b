' Shows a red frame around a form while a caller-supplied predicate reports a link. It polls that
' predicate every 400 ms and also checks it on handle creation or when UpdateNow is called.
' Refresh turns the predicate result into state 0 or 1 and acts only when that state changes: it
' sets the DWM border color through Apply, records whether that call succeeded, then calls
' PlaceRing. PlaceRing also runs on the form's move, resize and visibility events, and either
' hides the owned RingForm or sizes and positions it over the form's frame. The state field, the
' DWM success flag and the ring window are shared by these paths, and closing the form stops the
' timer and disposes the ring.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

''' <summary>
''' 프로그램 창이 고객의 원격지원에 연결돼 있으면 창 테두리를 빨간색으로 표시한다.
''' 1) DWMWA_BORDER_COLOR 로 창 본체의 테두리 색을 바꾸고(Windows 11)
''' 2) 추가로, 창 가장자리를 항상 떠 있는 빨간 링으로 한 번 더 둘러싼
'''    보조 창을 창의 화면상 사각형에 맞춰 배치한다.
''' </summary>
Public Class LinkBorder

    ''' <summary>
    ''' Returns an HRESULT; Apply treats only 0 as success, and PlaceRing treats any nonzero
    ''' result from the Get call as a failure.
    ''' </summary>
    <DllImport("dwmapi.dll")>
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    <DllImport("dwmapi.dll")>
    Private Shared Function DwmGetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef value As RECT, size As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowRect(hwnd As IntPtr, ByRef r As RECT) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
        X As Integer, Y As Integer, cx As Integer, cy As Integer, uFlags As Integer) As Boolean
    End Function

    Private Const DWMWA_EXTENDED_FRAME_BOUNDS As Integer = 9
    Private Const DWMWA_BORDER_COLOR As Integer = 34
    ''' <summary>
    ''' All bits set is the value DWM takes to restore the system's own border color, so Apply
    ''' uses it when the link ends.
    ''' </summary>
    Private Const COLOR_DEFAULT As Integer = &HFFFFFFFF
    Private Const COLOR_RED As Integer = &H2020E0 ' COLORREF(0x00bbggrr) = RGB(224,32,32)
    ' 색은 기존과 동일(DWM 테두리 색과 링 색이 같은 색).
    Private Shared ReadOnly RedColor As Color = Color.FromArgb(224, 32, 32)
    Private Const SWP_NOACTIVATE As Integer = &H10
    Private Const SWP_SHOWWINDOW As Integer = &H40

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECT
        Public Left, Top, Right, Bottom As Integer
    End Structure

    Private ReadOnly mForm As Form
    ''' <summary>
    ''' Invoked on every Refresh; an exception thrown by it counts as not linked.
    ''' </summary>
    Private ReadOnly mLinked As Func(Of Boolean)
    Private ReadOnly mTimer As Timer
    Private mState As Integer = -1 ' -1=미정, 0=평상, 1=빨강링
    ''' <summary>
    ''' Created by PlaceRing on the first linked placement and recreated if it was disposed;
    ''' this instance owns it and disposes it on FormClosed.
    ''' </summary>
    Private mRing As RingForm
    ''' <summary>
    ''' Result of the last Apply call, which picks the ring inset and thickness in PlaceRing.
    ''' </summary>
    Private mDwmOk As Boolean

    ''' <summary>
    ''' Private so that Attach's null checks always run before any handler is registered.
    ''' </summary>
    Private Sub New(f As Form, isLinked As Func(Of Boolean))
        mForm = f
        mLinked = isLinked
        ' This Timer raises Tick, so it is the WinForms timer and Refresh and the predicate
        ' run on the UI thread.
        mTimer = New Timer With {.Interval = 400}
        AddHandler mTimer.Tick, Sub() Refresh()
        ' A new handle carries no DWM color, so resetting the state to -1 forces Refresh to
        ' reapply even when the link value has not changed.
        AddHandler f.HandleCreated, Sub()
                                        mState = -1
                                        Refresh()
                                    End Sub
        ' Keeps the ring on the frame as the form moves or resizes, and hides it when the form
        ' is hidden or minimized.
        AddHandler f.Move, Sub() PlaceRing()
        AddHandler f.Resize, Sub() PlaceRing()
        AddHandler f.VisibleChanged, Sub() PlaceRing()
        ' Teardown errors are swallowed so that closing the form is not interrupted here.
        AddHandler f.FormClosed, Sub()
                                     Try
                                         mTimer.Stop()
                                         mTimer.Dispose()
                                         If mRing IsNot Nothing Then mRing.Dispose()
                                         mRing = Nothing
                                     Catch ex As Exception
                                     End Try
                                 End Sub
        mTimer.Start()
        ' If the handle does not exist yet, this first call returns early, and the
        ' HandleCreated handler repeats it later.
        Refresh()
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null form or predicate; the returned instance stays reachable
    ''' through the handlers it registered on the form.
    ''' </summary>
    Public Shared Function Attach(f As Form, isLinked As Func(Of Boolean)) As LinkBorder
        If f Is Nothing OrElse isLinked Is Nothing Then Return Nothing
        Return New LinkBorder(f, isLinked)
    End Function

    ''' <summary>
    ''' Clears the cached state so the next comparison cannot match, forcing Apply and PlaceRing
    ''' right away instead of waiting for the next tick.
    ''' </summary>
    Public Sub UpdateNow()
        mState = -1
        Refresh()
    End Sub

    ''' <summary>
    ''' Edge-triggered: while the predicate keeps returning True, only the first call after it
    ''' flips moves mState from 0 to 1 and reapplies, and later ticks return at the comparison.
    ''' </summary>
    Private Sub Refresh()
        Try
            If mForm.IsDisposed OrElse Not mForm.IsHandleCreated Then Return
            Dim linked As Boolean = False
            Try
                linked = mLinked.Invoke()
            Catch ex As Exception
            End Try
            Dim now As Integer = If(linked, 1, 0)
            If now = mState Then Return
            mState = now
            ' 창 본체 테두리 색 + 보조 링을 함께 전환
            mDwmOk = Apply(mForm, linked)
            PlaceRing()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>창 본체의 DWM 테두리 색만 바꾼다(보조 링은 건드리지 않음).</summary>
    Public Shared Function Apply(f As Form, red As Boolean) As Boolean
        ' Passes a 4-byte COLORREF; a nonzero HRESULT or an exception, for example from
        ' reading f.Handle, yields False, and PlaceRing then draws a thicker ring that is not
        ' inset.
        Try
            Dim v As Integer = If(red, COLOR_RED, COLOR_DEFAULT)
            Return DwmSetWindowAttribute(f.Handle, DWMWA_BORDER_COLOR, v, 4) = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>보조 링을 창 가장자리에 맞춰 배치한다.</summary>
    Private Sub PlaceRing()
        Try
            If mForm.IsDisposed OrElse Not mForm.IsHandleCreated Then Return
            ' 연결 상태가 아니거나 창이 보이지 않으면 링을 숨긴다.
            If mState <> 1 OrElse Not mForm.Visible OrElse mForm.WindowState = FormWindowState.Minimized Then
                If mRing IsNot Nothing AndAlso Not mRing.IsDisposed Then
                    ' Hide 경로는 다음 Show 시 미아 창을 남기는 경우가 있어,
                    ' 링이 보일 때 Hide하고, 핸들이 있으면 ShowWindow로 재차 강제로 숨긴다.
                    If mRing.Visible Then mRing.Hide()
                    If mRing.IsHandleCreated Then ShowWindow(mRing.Handle, 0) ' SW_HIDE
                End If
                Return
            End If

            ' 창의 화면상 실제 사각형(그림자 제외). 실패하면 GetWindowRect로 대신한다.
            Dim fr As RECT
            ' Marshal.SizeOf gives the byte size of the four-integer RECT that DWM fills.
            If DwmGetWindowAttribute(mForm.Handle, DWMWA_EXTENDED_FRAME_BOUNDS, fr, Marshal.SizeOf(GetType(RECT))) <> 0 Then
                GetWindowRect(mForm.Handle, fr)
            End If

            ' DWM 테두리 색이 적용됐으면 링을 1픽셀 안쪽으로 들여 둔다
            ' (DWM 실패 시 창 사각형에 그대로 맞춘다).
            Dim inset As Integer = If(mDwmOk, 1, 0)
            ' For a frame with Left 100, Top 50, Right 900 and Bottom 650, DWM success gives a
            ' ring at (101, 51), 798 by 598, with thickness 1; without DWM success it is at
            ' (100, 50), 800 by 600, with thickness 2.
            Dim t As Integer = If(mDwmOk, 1, 2) ' 링 두께(DWM 실패 시 약간 굵게)
            Dim rl As Integer = fr.Left + inset
            Dim rt As Integer = fr.Top + inset
            Dim rw As Integer = (fr.Right - fr.Left) - inset * 2
            Dim rh As Integer = (fr.Bottom - fr.Top) - inset * 2
            ' A frame under 10 pixels in either direction returns without moving or hiding a
            ' ring that already exists.
            If rw < 10 OrElse rh < 10 Then Return

            If mRing Is Nothing OrElse mRing.IsDisposed Then
                mRing = New RingForm()
                ' 소유자로 붙여 작업표시줄 정리 시 함께 정리되게 하고 화면에 올린다.
                mRing.Show(mForm)
            End If
            ' 링 영역을 크기와 두께에 맞춘다.
            mRing.SetRing(rw, rh, t)
            ' SWP_NOACTIVATE: 포커스를 빼앗아 창이 비활성처럼 보이는 것을 막는다.
            ' SWP_SHOWWINDOW로 링이 숨겨진 상태였어도 확실하게 표시한다.
            SetWindowPos(mRing.Handle, IntPtr.Zero, rl, rt, rw, rh,
                SWP_NOACTIVATE Or SWP_SHOWWINDOW)
            ' Also sets the WinForms Visible flag, which the hide path above checks before it
            ' calls Hide.
            If Not mRing.Visible Then mRing.Visible = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>창 본체에 맞춰 둔 윈도우를 빨간색 링으로 그리는 투명 창.
    ''' 빨강 배경을 체 모양 영역(바깥 직사각형 - 안쪽 직사각형)으로 잘라
    ''' 가운데는 완전히 뚫린 띠만 남긴다. 클릭은 아래 창으로 통과하고
    ''' 창 활성화를 훔치지 않는다.</summary>
    Private Class RingForm
        Inherits Form

        ''' <summary>
        ''' Last size and thickness passed to SetRing; they start at 0 and let unchanged calls
        ''' skip rebuilding the region.
        ''' </summary>
        Private mW As Integer
        Private mH As Integer
        Private mT As Integer

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            ' Only the area kept by the region is drawn, so this back color is the visible
            ' ring.
            BackColor = RedColor
            Size = New Size(10, 10)
        End Sub

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True ' 처음 표시될 때도 포커스를 가져가지 않는다
            End Get
        End Property

        Protected Overrides ReadOnly Property CreateParams As CreateParams
            Get
                Dim p As CreateParams = MyBase.CreateParams
                ' WS_EX_TOOLWINDOW(작업표시줄/Alt+Tab 제외) | WS_EX_NOACTIVATE(활성화하지 않음) | WS_EX_TRANSPARENT(클릭 투과)
                p.ExStyle = p.ExStyle Or &H80 Or &H8000000 Or &H20
                Return p
            End Get
        End Property

        ''' <summary>마우스 활성 비활성 어느 쪽에서도 클릭을 흘려보낸다.</summary>
        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = &H84 Then        ' WM_NCHITTEST
                m.Result = New IntPtr(-1) ' HTTRANSPARENT
                Return
            End If
            If m.Msg = &H21 Then        ' WM_MOUSEACTIVATE
                m.Result = New IntPtr(3) ' MA_NOACTIVATE
                Return
            End If
            ' All other messages get the default handling.
            MyBase.WndProc(m)
        End Sub

        ''' <summary>
        ''' Detaches the region before disposing it, so the form does not keep a reference to a
        ''' disposed Region while the base class tears down.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    Dim r = Region
                    Region = Nothing
                    If r IsNot Nothing Then r.Dispose()
                Catch ex As Exception
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>링 영역을 (w,h) 크기, 두께 t 로 재구성한다. 크기가 바뀔 때만
        ''' Region을 다시 만든다(바깥 직사각형 - 안쪽 직사각형 = 체 모양).</summary>
        Public Sub SetRing(w As Integer, h As Integer, t As Integer)
            ' An unchanged size and thickness return early, so frequent Move events only
            ' reposition the window.
            If w = mW AndAlso h = mH AndAlso t = mT Then Return
            mW = w : mH = h : mT = t
            Dim reg As New Region(New Rectangle(0, 0, w, h))
            ' For w 800, h 600 and t 2, the hole starts at (2, 2) and is 796 by 596, leaving a
            ' 2-pixel band; Math.Max keeps the hole at least 1 pixel wide when t*2 reaches w
            ' or h.
            reg.Exclude(New Rectangle(t, t, Math.Max(1, w - t * 2), Math.Max(1, h - t * 2)))
            ' The old region is disposed only after the new one is assigned, so the form never
            ' holds a disposed region.
            Dim old = Region
            Region = reg
            If old IsNot Nothing Then old.Dispose()
        End Sub
    End Class
End Class
