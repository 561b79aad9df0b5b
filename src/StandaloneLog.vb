' Appends timestamped error records, with app version and OS, to the first path in LogPaths that
' accepts the write.
Imports System.IO

Module StandaloneLog
    '  도우미가 오류기록을 직접 남긴다.

    Friend Sub Write(where As String, ex As Exception)
        Dim line As String = String.Format("[{0:yyyy-MM-dd HH:mm:ss}] {1} / 버전 {2} / {3}{4}{5}{6}{7}",
                                           Date.Now, where,
                                           Application.ProductVersion, Environment.OSVersion,
                                           vbCrLf, ex, vbCrLf, vbCrLf)
        ' Paths are tried in order: a failure moves to the next and the first success stops the
        ' loop, so a record is written once, or dropped silently if every path fails.
        For Each p As String In LogPaths()
            Try
                File.AppendAllText(p, line, System.Text.Encoding.UTF8)
            Catch
                Continue For
            End Try
            Exit For
        Next
    End Sub

    '  기록 자리들. 받기 설정 폴더가 우선이고, 그쪽을 못 쓰면 임시 폴더에 남긴다.
    Friend Function LogPaths() As String()
        Dim l As New List(Of String)
        ' If the save folder cannot be resolved, only the temp-folder file remains.
        Try
            l.Add(Path.Combine(GetChatSavePath(), "오류기록.txt"))
        Catch
        End Try
        l.Add(Path.Combine(Path.GetTempPath(), "HelpMe_오류기록.txt"))
        Return l.ToArray()
    End Function
End Module
