' Globals shared by the forms: the start-up values, the session flags and small helpers.
Imports System.IO
Imports System.Security.Principal

Public Module modGlobals

    ' Separator of the command-line fields and the session id handed to RServer.
    Public pLMID As String = "^_50_'t_"
    ' Protocol word that tells the agent the size of the monitor now shared.
    Public MarkResProt As String = "screen_resolution"
    Public MSGChatDBAdministra As String = "技術支援中心"
    ' The customer-number format that frmConfirm checks (length and the unfilled mask).
    Public CheckBiznumberFormat As String = "0000-00-0000"

    Public LI As LicenseInfo
    Public DisconnectedByAgent As Boolean
    Public DisconnectedNormally As Boolean

    Public ReadOnly Property AppHome As String
        Get
            Return My.Settings.AppHome
        End Get
    End Property

    Public Function IsNothingOrEmpty(value As Object) As Boolean
        Return value Is Nothing OrElse value Is DBNull.Value OrElse String.IsNullOrEmpty(value.ToString())
    End Function

    Public Sub HanOn(handle As IntPtr)
        Dim c As Control = Control.FromHandle(handle)
        If c IsNot Nothing Then c.ImeMode = ImeMode.Hangul
    End Sub

    Public Function IsRunAsAdministrator() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Function SetForegroundWindow(handle As IntPtr) As Boolean
        Dim f As Form = TryCast(Control.FromHandle(handle), Form)
        If f Is Nothing Then Return False
        f.Activate()
        Return True
    End Function

    Public Function ConfirmYesNo(message As String, Optional title As String = "", Optional defaultYes As Boolean = False) As DialogResult
        Return MessageBox.Show(message, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                               If(defaultYes, MessageBoxDefaultButton.Button1, MessageBoxDefaultButton.Button2))
    End Function

    Public Function GetChatSavePath() As String
        Dim p As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "HelpMe")
        Directory.CreateDirectory(p)
        Return p
    End Function

    ' Called once RServer runs: the wait cursor that the connect set ends.
    Public Sub StartRemoteSupport(bounds As Rectangle)
        Cursor.Current = Cursors.Default
    End Sub

    Public Function IsMeOnTop(f As Form) As Boolean
        Return Attention.IsOnTop(f)
    End Function

End Module

Public Module modScreenSize

    Public Function GetFullScreenBounds() As Rectangle
        Dim r As Rectangle = Rectangle.Empty
        For Each sc As Screen In Screen.AllScreens
            r = If(r.IsEmpty, sc.Bounds, Rectangle.Union(r, sc.Bounds))
        Next
        Return r
    End Function

    ' Callers send WM_SETREDRAW (11) around batch edits; managed WinForms has no such switch, so
    ' painting goes on and the caller's own Invalidate repaints the result.
    Public Function SendMessage(hWnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr
        Return IntPtr.Zero
    End Function

End Module

' Draws the user's eye to a window; with managed WinForms only, that is bringing it forward.
Public NotInheritable Class clsFlashWindow
    Public Shared Sub FlashWindow(hwnd As IntPtr, flashCaption As Boolean, untilForeground As Boolean, count As Integer)
        Dim f = TryCast(Control.FromHandle(hwnd), Form)
        If f IsNot Nothing AndAlso Form.ActiveForm IsNot f Then f.Activate()
    End Sub
End Class
