' Alerts the user when a form is minimized or is not the foreground window. IsOnTop compares the
' foreground window handle with the form's handle. Notify does nothing when that check holds;
' otherwise it plays a sound and flashes the window through user32's FlashWindowEx. Both methods
' swallow their errors.
Imports System.Runtime.InteropServices

Public NotInheritable Class Attention
    ' 창이 사용자에게 안 보이거나 포커스가 다른 창에 있으면
    ' 수신음과 깜빡임으로 알린다.

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As Integer
        Public hwnd As IntPtr
        Public dwFlags As Integer
        Public uCount As Integer
        Public dwTimeout As Integer
    End Structure
    Private Declare Function FlashWindowEx Lib "user32.dll" (ByRef pwfi As FLASHWINFO) As Boolean
    Private Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr

    ''' <summary>
    ''' A form that is disposed, has no handle yet or is minimized counts as not on top, and any
    ''' exception also yields False.
    ''' </summary>
    Public Shared Function IsOnTop(f As Form) As Boolean
        Try
            If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return False
            If f.WindowState = FormWindowState.Minimized Then Return False
            Return GetForegroundWindow() = f.Handle
        Catch
            Return False
        End Try
    End Function

    Public Shared Sub Notify(f As Form, Optional sound As Boolean = True, Optional wasOnTop As Boolean? = Nothing)
        ' wasOnTop: 호출한 쪽이 미리 확인한 포커스 여부. 없으면 여기서 확인한다.
        Try
            If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return
            ' The If operator evaluates IsOnTop only when the caller passed no value.
            If If(wasOnTop, IsOnTop(f)) Then Return
            If sound Then
                Try : Media.SystemSounds.Exclamation.Play() : Catch : End Try
            End If
            ' 소리를 낸 뒤 다시 본다 — 그새 앞에 왔으면 몇 번만, 아니면 창이 앞에 올 때까지 깜빡인다.
            Dim onTop = IsOnTop(f)
            Dim fw As New FLASHWINFO
            ' FlashWindowEx expects the size of the structure in cbSize.
            fw.cbSize = Runtime.InteropServices.Marshal.SizeOf(GetType(FLASHWINFO))
            fw.hwnd = f.Handle
            fw.dwFlags = If(onTop, 3, 15) '3 = 타이틀+작업 표시줄 = (1 OR 2), 15 = 전부(앞에 올 때까지)
            fw.uCount = If(onTop, 8, 0)
            fw.dwTimeout = 0
            FlashWindowEx(fw)
        Catch
        End Try
    End Sub
End Class
