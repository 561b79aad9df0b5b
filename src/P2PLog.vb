' Appends timestamped lines tagged with the process name to one file in the temp folder. When the
' file exceeds 1 MiB it is deleted first, so it starts over.
''' <summary>
''' 집약-client(rs-/sb-) 진단 로그 — %TEMP%\LanvibexCS_p2p.log. 1MB 를 넘으면 새로 시작.
''' </summary>
Public NotInheritable Class P2PLog
    Private Shared ReadOnly LockObj As New Object()

    Private Sub New()
    End Sub

    Public Shared Sub Write(ByVal [text] As String)
        ' All failures are swallowed, so Write does not throw into callers such as ResolveServer.
        Try
            Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "LanvibexCS_p2p.log")
            ' The lock serialises the size check and the append, but only among threads of this
            ' process.
            SyncLock LockObj
                If System.IO.File.Exists(path) Then
                    If (New System.IO.FileInfo(path)).Length > 1048576L Then System.IO.File.Delete(path)
                End If
                System.IO.File.AppendAllText(path,
                    System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) &
                    "  [" & System.Diagnostics.Process.GetCurrentProcess().ProcessName & "] " & [text] & System.Environment.NewLine,
                    System.Text.Encoding.UTF8)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
End Class
