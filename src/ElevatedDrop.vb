' Lets this elevated process accept files dropped on a helper. UIPI blocks drag-and-drop from
' lower-integrity windows, so the helper sends the file list as a WM_COPYDATA message instead.
' Install runs once: it opens WM_COPYDATA for the whole process and starts a 500 ms timer. Each
' Scan attaches a Receiver to any newly seen open form that holds an AllowDrop control, and drops
' receivers for forms that no longer qualify. A Receiver parses the pipe-separated list and posts
' Deliver to the UI thread, which calls the target control's OnDragDrop as a real drop would.
Imports System.Runtime.InteropServices

' UIPI 때문에 관리자 권한 창은 일반 창에서 끌어 놓기를 받지 못한다.
' 그래서 도우미가 보내는 WM_COPYDATA로 파일 목록을 직접 받는다 → 끌어 놓기로 업로드 가능

Friend NotInheritable Class ElevatedDrop
    '=== Win32 ===
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ChangeWindowMessageFilter(msg As Integer, flag As Integer) As Boolean
    End Function
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function ChangeWindowMessageFilterEx(hWnd As IntPtr, msg As Integer, action As Integer, info As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SetProp(hWnd As IntPtr, name As String, data As IntPtr) As Boolean
    End Function
    Private Const WM_COPYDATA As Integer = 74
    Private Const MSGFLT_ALLOW As Integer = 1
    Private Const MSGFLT_ADD As Integer = 1
    ''' <summary>
    ''' Compared with dwData of each incoming COPYDATASTRUCT; a message with any other tag gets the
    ''' form's normal handling.
    ''' </summary>
    Private Shared ReadOnly COPYDATA_FILES As IntPtr = New IntPtr(&H454E5444) ' 보내는 쪽과 약속한 "파일 전송" 표시
    ''' <summary>
    ''' Sequential layout matches the native COPYDATASTRUCT, so Marshal.PtrToStructure can read it
    ''' straight from a WM_COPYDATA lParam.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    Private Shared Installed As Boolean
    Private Shared ScanTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Cleared the first time the Ex entry point is missing, so later scans rely on the
    ''' process-wide filter alone.
    ''' </summary>
    Private Shared HasFilterEx As Boolean = True   ' Ex 지원 안 되면 이후 호출 중지

    Public Shared Sub Install()
        ' Installed is set only after the OS and administrator checks pass, so a non-admin call
        ' returns each time without starting the timer.
        If Installed Then Return
        Try
            ' Vista(6) 이상의 UIPI 메시지 필터 (XP에서는 없음)
            If Environment.OSVersion.Version.Major < 6 Then Return
            ' UIPI 우회는 관리자 프로세스가 아니면 효과 없음
            If Not New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator) Then Return
            ' Set before the Win32 calls, so a failure after this point still blocks a second
            ' install.
            Installed = True
            ' 창이 여러 개라 프로세스 전체 허용을 먼저 켜고,
            ' 0.5초마다 창을 훑어 받기를 건다
            ChangeWindowMessageFilter(WM_COPYDATA, MSGFLT_ALLOW)
            ' A Windows Forms timer ticks on the UI thread, so Scan and Hooks are used from that
            ' thread only.
            ScanTimer = New System.Windows.Forms.Timer With {.Interval = 500}
            AddHandler ScanTimer.Tick, Sub() Scan()
            ScanTimer.Start()
            FileTransfer.Log("관리자 권한: 끌어 놓기 도우미 받기 켬")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps each hooked form handle to the Receiver subclassing it; keys missing from the latest
    ''' scan are released and removed.
    ''' </summary>
    Private Shared ReadOnly Hooks As New Dictionary(Of IntPtr, Receiver)

    ''' <summary>
    ''' Each pass hooks forms not yet in Hooks, then unhooks every key not seen this pass, so a form
    ''' whose AllowDrop controls are all switched off is unhooked like a closed one. Any exception
    ''' ends the pass silently and the next tick retries.
    ''' </summary>
    Private Shared Sub Scan()
        Try
            Dim live As New HashSet(Of IntPtr)
            For Each f As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms
                ' Forms with no AllowDrop control are never hooked, so helper messages sent to
                ' them get default handling.
                If f.IsHandleCreated AndAlso Not f.IsDisposed AndAlso FirstAllowDrop(f) IsNot Nothing Then
                    Dim h As IntPtr = f.Handle
                    live.Add(h)
                    If Not Hooks.ContainsKey(h) Then
                        ' 창별 UIPI 허용(Ex)은 지원되는 버전에서만 쓰고,
                        ' 지원 안 되면 계속 호출하지 않는다
                        SetProp(h, "LanvibexDropTarget", New IntPtr(1))
                        If HasFilterEx Then
                            Try
                                ChangeWindowMessageFilterEx(h, WM_COPYDATA, MSGFLT_ALLOW, IntPtr.Zero)
                            Catch ex As EntryPointNotFoundException
                                HasFilterEx = False
                            End Try
                        End If
                        ' The Receiver constructor subclasses the form's window at once, so
                        ' WM_COPYDATA is caught from this tick on.
                        Hooks(h) = New Receiver(f)
                    End If
                End If
            Next
            ' 닫힌 창은 제거
            For Each k As IntPtr In Hooks.Keys.Where(Function(key) Not live.Contains(key)).ToList
                Try
                    ' A failed release is ignored, so the stale entry is still removed below.
                    Hooks(k).ReleaseHandle()
                Catch ex As Exception

                End Try
                Hooks.Remove(k)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ' 창에서 끌어 놓기를 받을 첫 AllowDrop 컨트롤
    Private Shared Function FirstAllowDrop(c As System.Windows.Forms.Control) As System.Windows.Forms.Control
        If c Is Nothing Then Return Nothing
        If c.AllowDrop AndAlso Not TypeOf c Is System.Windows.Forms.WebBrowser Then Return c
        For Each x As System.Windows.Forms.Control In c.Controls
            Dim y As System.Windows.Forms.Control = FirstAllowDrop(x)
            If y IsNot Nothing Then Return y
        Next
        Return Nothing
    End Function

    Private Shared Sub Deliver(f As System.Windows.Forms.Form, files As String())
        Try
            ' The target is looked up again at delivery time, because the controls may have
            ' changed since the message arrived.
            Dim rcv As System.Windows.Forms.Control = FirstAllowDrop(f)
            FileTransfer.Log("관리자 권한 끌어 놓기(도우미): " & files.Length & "개 → " & If(rcv Is Nothing, "받을 곳 없음", rcv.GetType.Name))
            ' An empty list is still logged, but no drop is raised.
            If rcv Is Nothing OrElse files.Length = 0 Then Return
            Dim data As New System.Windows.Forms.DataObject(System.Windows.Forms.DataFormats.FileDrop, files)
            ' The message carries no coordinates, so the current cursor position stands in as the
            ' drop point; key state 0 means no buttons or modifier keys.
            Dim pt As Point = System.Windows.Forms.Cursor.Position
            Dim arg As New System.Windows.Forms.DragEventArgs(data, 0, pt.X, pt.Y, System.Windows.Forms.DragDropEffects.Copy, System.Windows.Forms.DragDropEffects.Copy)
            ' 실제 끌어 놓기와 같은 방식: 받을 곳의 OnDragDrop 호출
            GetType(System.Windows.Forms.Control).GetMethod("OnDragDrop", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).Invoke(rcv, New Object() {arg})
        Catch ex As Exception

        End Try
    End Sub

    Private NotInheritable Class Receiver
        Inherits System.Windows.Forms.NativeWindow
        Private ReadOnly Owner As System.Windows.Forms.Form
        Public Sub New(f As System.Windows.Forms.Form)
            Owner = f
            ' AssignHandle subclasses the form's existing window; Owner is kept for BeginInvoke.
            AssignHandle(f.Handle)
        End Sub
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            If m.Msg = WM_COPYDATA Then
                Try
                    ' lParam points into the sender's message data, which is valid only while this
                    ' message is handled, so the files are copied into strings before returning.
                    Dim p As COPYDATASTRUCT = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                    If p.dwData = COPYDATA_FILES AndAlso p.cbData > 0 Then
                        ' The string ends at the first null character, not at cbData. Example:
                        ' "C:\a.txt|C:\b.txt|" gives two paths, since RemoveEmptyEntries drops the
                        ' empty piece after the last pipe.
                        Dim files As String() = Marshal.PtrToStringUni(p.lpData).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        ' Result 1 is what the sender's SendMessage gets back as acknowledgement.
                        m.Result = New IntPtr(1) ' 수신 확인
                        ' 보내는 쪽이 기다리는 동안 여기서 처리하지 않고 UI 스레드로 넘김
                        Owner.BeginInvoke(New System.Action(Sub() Deliver(Owner, files)))
                        ' Returning skips MyBase.WndProc, so a handled message is not passed on to
                        ' the form.
                        Return
                    End If
                Catch ex As Exception

                End Try
            End If
            ' All other messages, including WM_COPYDATA with another tag or an empty payload,
            ' reach the form's normal window procedure.
            MyBase.WndProc(m)
        End Sub
    End Class
End Class
