' Collects recent log files and matching Application event log entries, masks personal data in
' them, and writes them into one UTF-8 zip in the temp folder. Build drives the flow:
' CandidateFiles picks deduplicated paths, ReadTail reads at most the last 3 MB of each,
' CollectEvents scans the event log from newest to oldest within day, count and size limits, and
' Mask scrubs each text apart from the listing. A listing of what was included and a PC
' information entry are placed at the front of the archive. When at most one entry was gathered,
' Build writes no zip, returns Nothing and puts a message in summary.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' 최근 비정상 동작(크래시 로그, Windows 이벤트 로그의 .NET 오류)과
''' PC 정보를 개인정보를 가려 하나의 zip으로 묶는다.
''' </summary>
Public NotInheritable Class ErrorLogPack

    ''' <summary>
    ''' Per-file cap: a larger file keeps only its last 3 MB and is marked in the listing.
    ''' </summary>
    Private Const MaxBytesPerFile As Long = 3 * 1024 * 1024
    ''' <summary>
    ''' The event scan stops at the first entry older than 30 days or after 10000 entries,
    ''' whichever comes first.
    ''' </summary>
    Private Const EventDays As Integer = 30
    Private Const MaxEventScan As Integer = 10000

    ''' <summary>
    ''' Group 1 keeps the Users or Documents and Settings segment and only the next folder name
    ''' is replaced, so C:\Users\someone\a.log keeps C:\Users\ and \a.log.
    ''' </summary>
    Private Shared ReadOnly ReUsers As New Regex("(?i)(\\Users\\|\\Documents and Settings\\)[^\\/:*?""<>|\r\n]+", RegexOptions.Compiled)
    Private Shared ReadOnly ReMail As New Regex("[A-Za-z0-9._%+\-]+@[A-Za-z0-9.\-]+\.[A-Za-z]{2,}", RegexOptions.Compiled)
    ''' <summary>
    ''' Group 1 is the text inside the quotes, which Mask's evaluator inspects.
    ''' </summary>
    Private Shared ReadOnly ReQuoted As New Regex("'([^'\r\n]*)'", RegexOptions.Compiled)
    ''' <summary>
    ''' Matches dash-separated groups such as 12-345-67890; the lookarounds stop a match inside
    ''' a longer digit run.
    ''' </summary>
    Private Shared ReadOnly RePhoneBiz As New Regex("(?<!\d)\d{2,4}-\d{2,4}-\d{4,5}(?!\d)", RegexOptions.Compiled)
    ' 숫자열(9자리+ = 사업자번호/전화/주민번호류)과 한글이 든 값은 가린다.
    Private Shared ReadOnly ReLongNum As New Regex("(?<![\d.])\d{9,}(?![\d.])", RegexOptions.Compiled)
    ''' <summary>
    ''' One Hangul syllable or compatibility jamo in a quoted value is enough to mask it.
    ''' </summary>
    Private Shared ReadOnly ReHangul As New Regex("[가-힣ㄱ-ㆎ]", RegexOptions.Compiled)

    ''' <summary>묶음 파일을 만든다. 보낼 기록이 없으면 Nothing. summary=요약(로그 수).</summary>
    Public Shared Function Build(customerLabel As String, ByRef summary As String) As String
        ' Cleared first, so an exception thrown later leaves it empty.
        summary = ""
        ' (zip 안 이름, 개인정보를 가린 전체 내용) 목록
        Dim items As New List(Of KeyValuePair(Of String, String))()
        ' Becomes the first zip entry and is written unmasked; it holds file names, sizes,
        ' times and exception type names.
        Dim listing As New StringBuilder()
        listing.AppendLine("엔택스CS 오류 기록 묶음")
        listing.AppendLine("만든 시각: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        listing.AppendLine("HelpMe 버전: " & Application.ProductVersion)
        listing.AppendLine("(사용자 폴더·PC 이름·메일·번호·따옴표 값 등 개인정보는 가렸습니다)")
        listing.AppendLine()

        For Each kv In CandidateFiles()
            Try
                Dim fi As New FileInfo(kv.Value)
                ' Missing or empty files are skipped and get no listing line.
                If Not fi.Exists OrElse fi.Length = 0 Then Continue For
                Dim content = ReadTail(fi.FullName)
                items.Add(New KeyValuePair(Of String, String)(kv.Key, Mask(content)))
                ' The size shown is the full file length, so a file over 3 MB is listed with
                ' its real size plus the tail-only note.
                listing.AppendLine($"{kv.Key}  ({FileTransfer.FormatSize(fi.Length)}, 수정 {fi.LastWriteTime:yyyy-MM-dd HH:mm}){If(fi.Length > MaxBytesPerFile, " - 끝부분만", "")}")
            Catch ex As Exception
                ' A read failure is noted in the listing but adds no entry, so it does not
                ' count toward the record total.
                listing.AppendLine($"{kv.Key}  (읽지 못함: {ex.GetType().Name})")
            End Try
        Next

        ' Windows 이벤트 로그의 프로그램 오류(.NET Runtime 등)
        Dim ev = CollectEvents()
        ' A failed event log read still returns note text, so it is packed as an entry and
        ' counted as a record.
        If ev.Length > 0 Then
            items.Add(New KeyValuePair(Of String, String)("이벤트로그_프로그램오류.txt", Mask(ev)))
            listing.AppendLine("이벤트로그_프로그램오류.txt  (Windows 이벤트 로그, 최근 " & EventDays & "일)")
        End If

        ' PC 정보(항상)
        Try
            ' Inserted at index 0; after the listing is inserted ahead of it, the order is
            ' listing, PC information, then the logs in the order found. If collecting it
            ' throws, the entry says so, as a failed event log read does.
            items.Insert(0, New KeyValuePair(Of String, String)("PC정보.txt",
                Mask(PcInfo.Collect() & vbCrLf & ".NET: " & Environment.Version.ToString() & vbCrLf &
                     "TEMP 남은 공간: " & FreeSpaceText(Path.GetTempPath()))))
        Catch ex As Exception
            items.Insert(0, New KeyValuePair(Of String, String)("PC정보.txt", "읽지 못함: " & ex.GetType().Name))
        End Try

        ' 실제 로그가 없으면(PC 정보만) 정리할 것이 없다고 본다
        If items.Count <= 1 Then
            summary = "보낼 비정상 동작 기록이 없습니다."
            Return Nothing
        End If

        items.Insert(0, New KeyValuePair(Of String, String)("목록.txt", listing.ToString()))

        ' The staging folder is shared across runs; CreateDirectory leaves an existing folder
        ' as it is.
        Dim staging As String = Path.Combine(Path.GetTempPath(), "LanvibexCS_zip")
        Directory.CreateDirectory(staging)
        Dim who = SafeName(customerLabel)
        ' Invalid characters in the label become underscores and the label is cut to 30
        ' characters; an empty label drops its part and the underscore.
        Dim zipName = "오류기록_" & If(who.Length > 0, who & "_", "") & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".zip"
        Dim zipPath As String = Path.Combine(staging, zipName)
        ' FileMode.CreateNew throws if the file exists, so a leftover with the same name is
        ' deleted first.
        If File.Exists(zipPath) Then File.Delete(zipPath)
        Using fs As New FileStream(zipPath, FileMode.CreateNew, FileAccess.Write)
            ' UTF-8 entry-name encoding keeps the non-ASCII entry names readable.
            Using archive As New ZipArchive(fs, ZipArchiveMode.Create, False, Encoding.UTF8)
                For Each kv In items
                    Dim e = archive.CreateEntry(kv.Key, CompressionLevel.Optimal)
                    ' New UTF8Encoding(True) writes a byte order mark at the start of each
                    ' entry.
                    Using w As New StreamWriter(e.Open(), New UTF8Encoding(True))
                        w.Write(kv.Value)
                    End Using
                Next
            End Using
        End Using
        ' Subtracts the listing and PC entries, so 5 entries are reported as 3 records.
        summary = (items.Count - 2) & "개 기록 + PC 정보"
        Return zipPath
    End Function

    ''' <summary>수집할 파일들(zip 안 이름, 실제 경로). 같은 파일은 한 번만.</summary>
    Private Shared Function CandidateFiles() As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))()
        ' Full paths are compared case-insensitively, so a file reached by two routes is added
        ' once, under the first name.
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim add As New Action(Of String, String)(
            Sub(zipName, p)
                Try
                    Dim full = Path.GetFullPath(p)
                    ' seen.Add runs before File.Exists, so a path that does not exist is
                    ' remembered too.
                    If seen.Add(full) AndAlso File.Exists(full) Then result.Add(New KeyValuePair(Of String, String)(zipName, full))
                Catch ex As Exception
                End Try
            End Sub)

        ' 프로그램 로그(TEMP)
        Dim temp As String = Path.GetTempPath()
        Try
            ' Zip entry names are bare file names, so files in different folders can share a
            ' name inside the archive.
            For Each p In Directory.GetFiles(temp, "LanvibexCS_*.log")
                add(Path.GetFileName(p), p)
            Next
        Catch ex As Exception
        End Try
        add("RemoteChat_screen.log", Path.Combine(temp, "RemoteChat_screen.log"))

        ' 업데이트 실패 단서
        Dim appdir As String = Application.StartupPath
        add("update_last.log", Path.Combine(appdir, "Temp", "update_last.log"))

        ' 크래시 로그(앱 설치 폴더 또는 사용자 로컬 폴더)
        Dim crashDirs() As String = {
            Path.Combine(appdir, "Log"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LanvibexCS", "Log")}
        ' A missing or unreadable folder is skipped without stopping the scan of the others.
        For Each d In crashDirs
            Try
                If Directory.Exists(d) Then
                    For Each p In Directory.GetFiles(d, "CSNote_crash*.log")
                        add(Path.GetFileName(p), p)
                    Next
                End If
            Catch ex As Exception
            End Try
        Next

        Return result
    End Function

    ''' <summary>파일의 끝부분만 읽는다(너무 크면). 경계에서 걸린 줄을 잘라낸다.</summary>
    Private Shared Function ReadTail(p As String) As String
        ' ReadWrite and Delete sharing let it read logs that another process still has open.
        Using fs As New FileStream(p, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            ' A 5 MB file is read from the 2 MB offset; a 1 MB file starts at 0 and is read
            ' whole.
            Dim start As Long = Math.Max(0, fs.Length - MaxBytesPerFile)
            fs.Seek(start, SeekOrigin.Begin)
            ' Encoding detection only sees a byte order mark at the start of the file, so a
            ' tail read is decoded as UTF-8.
            Using r As New StreamReader(fs, Encoding.UTF8, True)
                Dim s = r.ReadToEnd()
                If start > 0 Then
                    ' Drops the partial first line that the cut may have split, including a
                    ' multibyte character broken at the boundary.
                    Dim i = s.IndexOf(vbLf)
                    If i >= 0 Then s = s.Substring(i + 1)
                    s = "(앞부분 생략)" & vbCrLf & s
                End If
                Return s
            End Using
        End Using
    End Function

    ''' <summary>윈도우 이벤트 로그(Application)에서 엔택스CS 관련 오류/경고를 모은다.
    ''' .NET Runtime 런타임 예외는 따로 .log 파일이 없고 이벤트 로그에만 남으므로
    ''' 이곳에서 거른다. 제한(시간/건수/크기)을 두어 로그가 많아도 느려지지 않게 한다.</summary>
    Private Shared Function CollectEvents() As String
        Dim sb As New StringBuilder()
        Try
            ' Each message is searched for these names followed by .exe, ignoring case.
            Dim progs() As String = {"LanvibexCS", "HelpMe", "SmartUpdate", "CSNote", "CsCalc",
                                     "RemoteChat", "BizState", "CSShell", "FixMso"}
            Dim cutoff As DateTime = DateTime.Now.AddDays(-EventDays)
            Using el As New EventLog("Application")
                Dim total As Integer = el.Entries.Count
                Dim scanned As Integer = 0
                ' Walks from the highest index down; the first entry older than the cutoff
                ' ends the scan.
                For i As Integer = total - 1 To 0 Step -1
                    scanned += 1
                    ' Counts every visited entry, skipped ones included, so at most 10000 are
                    ' examined.
                    If scanned > MaxEventScan Then Exit For
                    Dim entry As EventLogEntry = Nothing
                    Try
                        ' An entry that cannot be loaded is skipped but still counts toward
                        ' the scan limit.
                        entry = el.Entries(i)
                    Catch ex As Exception
                        Continue For
                    End Try
                    ' 최근 항목만 보므로 기한을 넘기면 더 오래된 것은 볼 필요가 없다
                    If entry.TimeGenerated < cutoff Then Exit For
                    If entry.EntryType <> EventLogEntryType.Error AndAlso entry.EntryType <> EventLogEntryType.Warning Then Continue For
                    Dim src = entry.Source
                    If src <> ".NET Runtime" AndAlso src <> "Application Error" AndAlso
                       src <> "Application Hang" AndAlso src <> "Windows Error Reporting" Then Continue For
                    Dim msg = If(entry.Message, "")
                    Dim mentionsApp As Boolean = False
                    For Each pg In progs
                        If msg.IndexOf(pg & ".exe", StringComparison.OrdinalIgnoreCase) >= 0 Then mentionsApp = True : Exit For
                    Next
                    If Not mentionsApp Then Continue For
                    ' InstanceId And &HFFFF keeps the low 16 bits, which form the event ID
                    ' shown in Event Viewer.
                    sb.AppendLine("==== " & entry.TimeGenerated.ToString("yyyy-MM-dd HH:mm:ss") & "  " & src & "  " & entry.EntryType.ToString() & " (ID " & (entry.InstanceId And &HFFFFL) & ")")
                    ' Messages longer than 6000 characters are cut and end with an ellipsis.
                    If msg.Length > 6000 Then msg = msg.Substring(0, 6000) & " …"
                    sb.AppendLine(msg.Trim())
                    sb.AppendLine()
                    ' Checked after each entry is appended, so the text can end up slightly
                    ' over 1 MB of characters.
                    If sb.Length > 1024 * 1024 Then Exit For
                Next
            End Using
        Catch ex As Exception
            ' Text gathered before the failure is kept, and the note is added after it.
            sb.AppendLine("(이벤트 로그를 읽지 못함: " & ex.GetType().Name & ")")
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>개인정보 마스킹: 사용자 폴더명·PC 이름·메일 주소·전화/사업자번호·
    ''' 작은따옴표로 감싼 값(고객정보 박은 입력 로그). 날짜 같은 패턴은 보존한다.</summary>
    Public Shared Function Mask(text As String) As String
        If String.IsNullOrEmpty(text) Then Return ""
        ' Runs first, so user folder names are gone before the separate user name pass.
        Dim s As String = ReUsers.Replace(text, "$1(사용자)")
        Try
            Dim mn = Environment.MachineName
            ' Names under 3 characters are skipped so short, common substrings are not
            ' replaced everywhere.
            If Not String.IsNullOrEmpty(mn) AndAlso mn.Length >= 3 Then
                s = Regex.Replace(s, Regex.Escape(mn), "(PC)", RegexOptions.IgnoreCase)
            End If
            Dim un = Environment.UserName
            If Not String.IsNullOrEmpty(un) AndAlso un.Length >= 3 Then
                ' The lookarounds stop the user name from matching inside longer
                ' letter-or-digit runs; the machine name pass has no such guard.
                s = Regex.Replace(s, "(?<![A-Za-z0-9])" & Regex.Escape(un) & "(?![A-Za-z0-9])", "(사용자)", RegexOptions.IgnoreCase)
            End If
        Catch
        End Try
        s = ReMail.Replace(s, "(메일)")
        ' 작은따옴표로 감싼 값은 고객이 입력한 값(이름·주소·품명 등)일 때가 많으므로
        ' 한글이 들어 있거나, 숫자가 섞였거나, 길면 통째로 가린다. 순수 영문 짧은 단어
        ' (account·false·name 같은 로직/변수 이름)만 그대로 둔다. 빈 문자열('')은 보존.
        s = ReQuoted.Replace(s, Function(m)
                                    Dim inner As String = m.Groups(1).Value
                                    ' Empty quotes and values shaped yyyy-MM-dd, optionally
                                    ' followed by HH:mm or HH:mm:ss, stay as they are.
                                    If inner.Length = 0 OrElse Regex.IsMatch(inner, "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2})?)?$") Then
                                        Return m.Value
                                    End If
                                    Dim digits As Integer = 0
                                    For Each ch In inner
                                        If Char.IsDigit(ch) Then digits += 1
                                    Next
                                    ' 'name' is kept, 'A1234567' with 7 digits becomes '*',
                                    ' and any Hangul or more than 20 characters also masks the
                                    ' value.
                                    If ReHangul.IsMatch(inner) OrElse digits >= 6 OrElse inner.Length > 20 Then
                                        Return "'*'"
                                    End If
                                    Return m.Value
                                End Function)
        ' Runs before the long-number pass; 123-45-67890 becomes the number placeholder as a
        ' whole.
        s = RePhoneBiz.Replace(s, "(번호)")
        ' 주민번호·사업자번호·전화번호 등 9자리 이상의 숫자열도 가린다.
        s = ReLongNum.Replace(s, "(번호)")
        Return s
    End Function

    Private Shared Function SafeName(n As String) As String
        ' Null becomes empty, and Build then leaves the label out of the zip name.
        n = If(n, "").Trim()
        For Each c In Path.GetInvalidFileNameChars()
            n = n.Replace(c, "_"c)
        Next
        ' Cut only after invalid characters are replaced, so the limit applies to the final
        ' text.
        If n.Length > 30 Then n = n.Substring(0, 30)
        Return n
    End Function

    Private Shared Function FreeSpaceText(p As String) As String
        Try
            ' The root of the temp path picks the drive; any failure returns the fallback
            ' text.
            Return FileTransfer.FormatSize(New DriveInfo(Path.GetPathRoot(p)).AvailableFreeSpace)
        Catch ex As Exception
            Return "확인 못 함"
        End Try
    End Function
End Class
