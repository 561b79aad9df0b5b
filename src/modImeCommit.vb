' Registers an application-wide message filter that forces pending IME composition text into the
' focused control before clicks or certain keys move input elsewhere. Mouse-downs on another
' window, and Enter, Tab and F1–F12, always trigger CommitAndMarkDirty. Arrow and paging keys
' trigger it only inside a DataGridView cell editor. For a grid text-box editor,
' InsertCompositionIntoGridEdit cancels the composition, writes its text into the box itself and
' marks the cell dirty. Other windows just get an IME "complete" notification.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module modImeCommit

    ''' <summary>
    ''' These are the imm32 notification and composition-string index values passed to ImmNotifyIME
    ''' and ImmGetCompositionStringW.
    ''' </summary>
    Private Const NI_COMPOSITIONSTR = 21
    Private Const CPS_COMPLETE = 1
    Private Const GCS_COMPSTR = 8
    
    Private Const CPS_CANCEL = 4

    <DllImport("imm32.dll", EntryPoint:="ImmGetContext")>
    Private Function ImmGetContext(ByVal hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("imm32.dll", EntryPoint:="ImmReleaseContext")>
    Private Function ImmReleaseContext(ByVal hWnd As IntPtr, ByVal hIMC As IntPtr) As Boolean
    End Function

    <DllImport("imm32.dll", EntryPoint:="ImmNotifyIME")>
    Private Function ImmNotifyIME(ByVal hIMC As IntPtr, ByVal dwAction As Integer, ByVal dwIndex As Integer, ByVal dwValue As Integer) As Boolean
    End Function

    <DllImport("imm32.dll", EntryPoint:="ImmGetCompositionStringW")>
    Private Function ImmGetCompositionString(ByVal hIMC As IntPtr, ByVal dwIndex As Integer, ByVal lpBuf As IntPtr, ByVal dwBufLen As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="GetFocus")>
    Private Function GetFocus() As IntPtr
    End Function

    ''' <summary>
    ''' A non-Nothing value means the filter is already registered, so InstallImeCommitFilter adds
    ''' it at most once.
    ''' </summary>
    Private _filter As ImeCommitFilter = Nothing

    Private Class ImeCommitFilter
        Implements IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_SYSKEYDOWN As Integer = &H104
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_RBUTTONDOWN As Integer = &H204
        Private Const WM_MBUTTONDOWN As Integer = &H207
        Private Const WM_NCLBUTTONDOWN As Integer = &HA1

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Select Case m.Msg
                ' A click on a window other than the focused one commits the composition of the
                ' focused control. A click inside the focused control itself is ignored.
                Case WM_LBUTTONDOWN, WM_RBUTTONDOWN, WM_MBUTTONDOWN, WM_NCLBUTTONDOWN
                    Try
                        Dim ph = GetFocusedHwnd()
                        If ph <> IntPtr.Zero AndAlso ph <> m.HWnd Then CommitAndMarkDirty(ph)
                    Catch ex As Exception
                    End Try
                Case WM_KEYDOWN, WM_SYSKEYDOWN
                    Try
                        ' The virtual-key code is in the low 16 bits of wParam. Here 13 is Enter,
                        ' 9 is Tab, and &H70–&H7B are F1–F12.
                        Dim vk As Integer = CInt(m.WParam.ToInt64() And &HFFFFL)
                        If vk = 13 OrElse vk = 9 OrElse (vk >= &H70 AndAlso vk <= &H7B) Then
                            CommitAndMarkDirty(GetFocusedHwnd())
                        ElseIf vk = &H26 OrElse vk = &H28 OrElse vk = &H25 OrElse vk = &H27 OrElse
                           vk = &H21 OrElse vk = &H22 OrElse vk = &H24 OrElse vk = &H23 Then
                            ' Arrow, Page Up/Down, Home and End (&H21–&H28) commit only when the
                            ' focused window is a grid cell editor.
                            Dim fh = GetFocusedHwnd()
                            If GetEditingGridOf(fh) IsNot Nothing Then CommitAndMarkDirty(fh)
                        End If
                    Catch ex As Exception
                    End Try
            End Select
            ' Returning False passes every message on to its target, so the filter only observes
            ' and never consumes input.
            Return False
        End Function

    End Class

    Public Sub InstallImeCommitFilter()
        Try
            If _filter IsNot Nothing Then Exit Sub
            _filter = New ImeCommitFilter()
            Application.AddMessageFilter(_filter)
        Catch ex As Exception
        End Try
    End Sub

    Public Function CompleteImeCompositionIfComposing(ByVal hwnd As IntPtr) As Boolean
        If hwnd = IntPtr.Zero Then Return False
        Dim hIMC As IntPtr = IntPtr.Zero
        Try
            hIMC = ImmGetContext(hwnd)
            If hIMC = IntPtr.Zero Then Return False
            ' A null buffer with zero length returns the composition size in bytes. Zero or less
            ' means nothing is being composed, so the IME is not notified.
            Dim len = ImmGetCompositionString(hIMC, GCS_COMPSTR, IntPtr.Zero, 0)
            If len <= 0 Then Return False
            Return ImmNotifyIME(hIMC, NI_COMPOSITIONSTR, CPS_COMPLETE, 0)
        Catch ex As Exception
            Return False
        Finally
            Try
                ' The context must be released for the same window on every path, including the
                ' early returns, which is why the release sits in Finally.
                If hIMC <> IntPtr.Zero Then ImmReleaseContext(hwnd, hIMC)
            Catch ex As Exception
            End Try
        End Try
    End Function

    Friend Function GetFocusedHwnd() As IntPtr
        Try
            Return GetFocus()
        Catch ex As Exception
            Return IntPtr.Zero
        End Try
    End Function

    Friend Function GetEditingGridOf(ByVal hwnd As IntPtr) As DataGridView
        If hwnd = IntPtr.Zero Then Return Nothing
        Try
            ' Walks up the parent chain and returns a grid only when an editing control is found
            ' before any DataGridView. A focused grid that is not editing therefore yields
            ' Nothing.
            Dim c As Control = Control.FromChildHandle(hwnd)
            Do While c IsNot Nothing
                Dim idx = TryCast(c, IDataGridViewEditingControl)
                If idx IsNot Nothing Then Return idx.EditingControlDataGridView
                If TypeOf c Is DataGridView Then Return Nothing
                c = c.Parent
            Loop
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Function ReadCompositionString(ByVal hIMC As IntPtr) As String
        Dim len = ImmGetCompositionString(hIMC, GCS_COMPSTR, IntPtr.Zero, 0)
        If len <= 0 Then Return Nothing
        ' The size from the first call sets the buffer length, plus two spare bytes. The byte
        ' count n is halved to get UTF-16 characters, so 6 bytes gives 3 characters.
        Dim p = Marshal.AllocHGlobal(len + 2)
        Try
            Dim n = ImmGetCompositionString(hIMC, GCS_COMPSTR, p, len)
            If n <= 0 Then Return Nothing
            Return Marshal.PtrToStringUni(p, n \ 2)
        Finally
            Marshal.FreeHGlobal(p)
        End Try
    End Function

    Friend Function InsertCompositionIntoGridEdit(ByVal hwnd As IntPtr, ByVal g As DataGridView) As Boolean
        If hwnd = IntPtr.Zero OrElse g Is Nothing OrElse g.IsDisposed OrElse Not g.IsCurrentCellInEditMode Then Return False
        Dim tb = TryCast(g.EditingControl, TextBoxBase)
        ' If the focused window is not the grid's own text-box editor, this falls back to a plain
        ' IME complete. The cell is still marked dirty when that succeeds.
        If tb Is Nothing OrElse tb.IsDisposed OrElse Not tb.IsHandleCreated OrElse tb.Handle <> hwnd Then
            If CompleteImeCompositionIfComposing(hwnd) Then
                Try
                    If g.IsCurrentCellInEditMode Then g.NotifyCurrentCellDirty(True)
                Catch ex As Exception
                End Try
                Return True
            End If
            Return False
        End If
        Dim hIMC As IntPtr = IntPtr.Zero
        Try
            hIMC = ImmGetContext(hwnd)
            If hIMC = IntPtr.Zero Then Return False
            Dim composition = ReadCompositionString(hIMC)
            If String.IsNullOrEmpty(composition) Then Return False
            ' The snapshot lets the branches below detect whether cancelling left the composed
            ' text already in the box as the current selection.
            Dim snapshotText = tb.Text
            Dim snapshotStart = tb.SelectionStart
            Dim snapshotLen = tb.SelectionLength

            ImmNotifyIME(hIMC, NI_COMPOSITIONSTR, CPS_CANCEL, 0)

            ' If composition text survives the cancel, it is completed normally. If the box still
            ' shows the composition as its selection, only the caret moves past it: text "abxy",
            ' start 2, length 2, composition "xy" puts the caret at 4. Otherwise the composition
            ' replaces the selection.
            Dim lenAfter As Integer = ImmGetCompositionString(hIMC, GCS_COMPSTR, IntPtr.Zero, 0)
            If lenAfter > 0 Then
                ImmNotifyIME(hIMC, NI_COMPOSITIONSTR, CPS_COMPLETE, 0)
            ElseIf tb.Text = snapshotText AndAlso
                   snapshotLen = composition.Length AndAlso
                   snapshotStart + snapshotLen <= snapshotText.Length AndAlso
                   snapshotText.Substring(snapshotStart, snapshotLen) = composition Then
                tb.Select(snapshotStart + snapshotLen, 0)
            Else
                tb.SelectedText = composition
            End If

            ' Marking the cell dirty makes the grid treat the editor's changed text as a pending
            ' edit of the cell value.
            If g.IsCurrentCellInEditMode Then g.NotifyCurrentCellDirty(True)
            Return True
        Catch ex As Exception
            Return False
        Finally
            Try
                If hIMC <> IntPtr.Zero Then ImmReleaseContext(hwnd, hIMC)
            Catch ex As Exception
            End Try
        End Try
    End Function

    Private Sub CommitAndMarkDirty(ByVal hwnd As IntPtr)
        Try
            ' All failures are swallowed, so nothing thrown here can reach the message loop
            ' through PreFilterMessage.
            Dim g = GetEditingGridOf(hwnd)
            If g IsNot Nothing Then
                InsertCompositionIntoGridEdit(hwnd, g)
            Else
                CompleteImeCompositionIfComposing(hwnd)
            End If
        Catch ex As Exception
        End Try
    End Sub

End Module
