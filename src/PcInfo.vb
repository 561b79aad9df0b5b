' Builds a four-line text of PC details for a support request, with one helper for each line:
' Windows edition, LanvibexCS file version, monitors and antivirus products. Each helper catches
' failures from its probe and falls back to a default text. Nothing is cached between calls. The
' monitor probe runs on its own thread, which is waited on for at most two seconds.
Imports Microsoft.Win32

Public NotInheritable Class PcInfo
    ' 지원 요청에 붙이는 PC 정보(윈도·엔택스CS 버전·화면·백신)를 모은다.
    ' 부를 때마다 새로 모은다.
    Public Shared Function Collect() As String
        Dim sb As New Text.StringBuilder
        sb.AppendLine("윈도: " & WindowsText())
        sb.AppendLine("엔택스CS: " & LanvibexVersion())
        sb.AppendLine("화면: " & ScreensText())
        ' The last line uses Append, so the text has no trailing newline.
        sb.Append("백신: " & AntivirusText())
        Return sb.ToString
    End Function

    Private Shared Function WindowsText() As String
        ' 예: Windows 11 Pro 25H2 (빌드 26200.7308, 64비트)
        ' 윈도우11인데 레지스트리 이름이 10이면 11로 고친다 — 22000 빌드부터 11이다.
        Try
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                Dim product = CStr(key.GetValue("ProductName", "Windows"))
                Dim build = CStr(key.GetValue("CurrentBuild", ""))
                ' If DisplayVersion is absent, ReleaseId is used instead, and an empty string if
                ' neither exists.
                Dim ver = CStr(key.GetValue("DisplayVersion", key.GetValue("ReleaseId", "")))
                Dim b As Integer
                ' Example: ProductName "Windows 10 Pro" with CurrentBuild "26200" becomes "Windows
                ' 11 Pro"; an empty or non-numeric build leaves the name unchanged.
                If Integer.TryParse(build, b) AndAlso b >= 22000 Then product = product.Replace("Windows 10", "Windows 11")
                Dim ubr = key.GetValue("UBR", Nothing)
                Dim s = product
                If Not String.IsNullOrEmpty(ver) Then s &= " " & ver
                s &= " (빌드 " & build & If(ubr IsNot Nothing, "." & ubr.ToString, "") & ", " & If(Environment.Is64BitOperatingSystem, "64비트", "32비트") & ")"
                Return s
            End Using
        Catch
            ' Also reached when the key cannot be opened, because OpenSubKey then gives Nothing
            ' and GetValue throws.
            Return Environment.OSVersion.VersionString
        End Try
    End Function

    Private Shared Function LanvibexVersion() As String
        ' 예: 20260603
        Try
            ' Looks beside the running program first, then in its parent folder, and the first
            ' file found wins.
            For Each p In {IO.Path.Combine(Application.StartupPath, "LanvibexCS.exe"),
                           IO.Path.Combine(IO.Path.GetDirectoryName(Application.StartupPath), "LanvibexCS.exe")}
                If IO.File.Exists(p) Then Return FileVersionInfo.GetVersionInfo(p).FileVersion
            Next
        Catch
        End Try
        ' Also returned when neither file exists.
        Return "확인 못 함"
    End Function

    Private Shared Function ScreensText() As String
        ' 예: 3840×2160 150%, 1920×1080 100%
        ' MonitorList로 모니터마다 크기와 DPI 배율을 적는다(DPI를 인식하는 별도 스레드에서 부른다).
        ' 목록을 못 얻으면 화면 크기만 적는다.
        Dim mons As List(Of HelpMe.JRemote2.MonitorInfo) = Nothing
        Try
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  HelpMe.JRemote2.MonitorList.MakeThreadDpiAware()
                                                  mons = HelpMe.JRemote2.MonitorList.GetMonitors(True)
                                              Catch
                                              End Try
                                          End Sub)
            t.IsBackground = True
            t.Start()
            ' Waits at most 2 seconds; if mons is still Nothing by then, the Screen.AllScreens
            ' branch below lists sizes only.
            t.Join(2000)
        Catch
        End Try
        Dim items As New List(Of String)
        If mons IsNot Nothing AndAlso mons.Count > 0 Then
            For Each m In mons
                Dim x = m.Bounds.Width & "×" & m.Bounds.Height
                ' 96 DPI is 100%, so a DPI of 144 gives 144 × 100 / 96 = 150%.
                If m.Dpi > 0 Then x &= " " & CInt(m.Dpi * 100 / 96) & "%"
                ' 한 대면 번호·주 표기를 덜어낸다(크기·배율만). 여러 대면 1번(주) 2번 식으로 구분.
                If mons.Count > 1 Then x = m.Number & "번" & If(m.Primary, "(주) ", " ") & x
                items.Add(x)
            Next
        Else
            For Each s In Screen.AllScreens
                items.Add(s.Bounds.Width & "×" & s.Bounds.Height)
            Next
        End If
        Return String.Join(", ", items)
    End Function

    Private Shared Function AntivirusText() As String
        Dim list As New List(Of String)
        Try
            ' Late-bound WMI query against the SecurityCenter2 namespace; any failure leaves the
            ' list empty.
            Dim wmi As Object = GetObject("winmgmts:\\.\root\SecurityCenter2", Nothing)
            For Each av As Object In wmi.ExecQuery("SELECT displayName FROM AntiVirusProduct")
                Dim n = CStr(av.displayName)
                ' Empty names and repeats are skipped, so a product reported twice appears once.
                If Not String.IsNullOrEmpty(n) AndAlso Not list.Contains(n) Then list.Add(n)
            Next
        Catch
        End Try
        Return If(list.Count = 0, "확인 못 함", String.Join(", ", list))
    End Function
End Class
