' Builds the technician's quick-launch menu and runs the chosen item on the other PC. BuildMenu
' turns the shared Entries table into a themed context menu whose clicks pass an item key to a
' caller-supplied send callback, and the receiving side hands that key to TryRun, which starts a
' process, opens a settings page or gathers windows. Both sides agree on what may be offered
' through colon-separated capability tags: CapabilityTags reports this PC's tags, and
' PeerCaps.FromParts reads the peer's to decide which items are enabled. GatherWindows enumerates
' monitors and the top-level windows of the GatherProcesses names, and moves only windows judged
' off-screen, centering them on a monitor. Menu icons are bitmaps owned by the menu and freed when
' it is disposed, while the glyph font is cached once for the process.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

' ============================================================
' RemoteLaunch — 원격 중 고객 PC 바로 실행 메뉴. 목록은 헷갈림 방지로 안정성 높은 것만.
' legacy=True 항목만 상대가 구버전이어도 활성.
' 항목 선택 시 상대에게 항목 키 전송 → 상대 측 TryRun 실행.
' ============================================================
Public NotInheritable Class RemoteLaunch
    ' 상대 클라 capability 태그 (supportTags). :lx1 확장 바로실행, :lxc 크롬 실행, :lxe 엣지 실행.
    Public Const FeatureTag As String = "lx1"
    ''' <summary>
    ''' Tags are stored without the leading colon. CapabilityTags prefixes each one with ':' and
    ''' FromParts compares them bare, so both sides must use these exact strings.
    ''' </summary>
    Private Const ChromeTag As String = "lxc"
    Private Const EdgeTag As String = "lxe"
    ''' <summary>
    ''' Opened by the browser, chrome and edge keys. For edge with no executable found, it is
    ''' appended to the microsoft-edge: protocol prefix.
    ''' </summary>
    Public Const HomePage As String = "https://www.lanvibex.co.kr"
    ''' <summary>
    ''' Pixel side of every menu icon bitmap. BuildMenu also uses it for ImageScalingSize so the
    ''' icons are not rescaled.
    ''' </summary>
    Private Const IconSize As Integer = 24
    ''' <summary>
    ''' Created on the first MakeIcon call and shared by all menus. DisposeIcons frees only item
    ''' images, so this font lives for the whole process.
    ''' </summary>
    Private Shared sGlyphFont As Font     ' lazy 캐시: 글리프 아이콘용 Segoe MDL2 Assets
    ''' <summary>
    ''' Order here is the menu order, and entries with a Nothing key become separators. The other
    ''' arguments are key, label, legacy flag, glyph code point and 24-bit RGB tint. Keys must match
    ''' TryRun's Select Case and are compared in lowercase.
    ''' </summary>
    Private Shared ReadOnly Entries() As Entry = {
        New Entry("gatherwin", "엔택스CS 창 화면 안으로 모으기", False, &HE740, &HE11D48),
        New Entry(Nothing, Nothing),
        New Entry("notepad", "메모장", True, &HE70F, &H3B82F6),            ' 메모장
        New Entry("explorer", "탐색기", True, &HE8B7, &HF59E0B),           ' 탐색기
        New Entry("mspaint", "그림판", False, &HE790, &HEC4899),           ' 그림판
        New Entry("cmd", "명령 프롬프트", False, &HE756, &H64748B),        ' 터미널
        New Entry("browser", "기본 브라우저", True, &HE774, &HEA5E9),      ' 브라우저
        New Entry("chrome", "크롬", False, &HE909, &H22C55E),              ' 크롬
        New Entry("edge", "엣지", False, &HE909, &H14B8A6),                ' 엣지
        New Entry(Nothing, Nothing),
        New Entry("controlpanel", "제어판", True, &HE713, &H6366F1),       ' 제어판
        New Entry("taskmgr", "작업 관리자", False, &HE9D9, &HEF4444),      ' 작업 관리자
        New Entry("printers", "프린터 및 스캐너", False, &HE749, &H8B5CF6), ' 프린터
        New Entry("display", "디스플레이 설정", False, &HE7F4, &H6B6D4),   ' 디스플레이 설정
        New Entry("programs", "프로그램 추가/제거", False, &HE71D, &HF97316), ' 프로그램 추가/제거
        New Entry("msinfo", "시스템 정보", False, &HE946, &H3B82F6),       ' 시스템 정보
        New Entry("eventvwr", "이벤트 뷰어", False, &HE81C, &HA855F7),     ' 이벤트 뷰어
        New Entry("winupdate", "Windows 업데이트", False, &HE895, &H10B981)} ' Windows 업데이트
    ' 엔택스CS·helpme 연관 프로세스(LanvibexCS·CsCalc·CSNote·BizState·Char·RemoteChat).
    Private Shared ReadOnly GatherProcesses() As String =
        {"LanvibexCS", "CsCalc", "CSNote", "BizState", "Char", "RemoteChat"}

    ''' <summary>
    ''' No instances are created; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>내 PC에서 실행 가능한 항목 태그 — 콤마 없는 콜론 문자열(hello supportTags).</summary>
    Public Shared Function CapabilityTags() As String
        ' Example results: ':lx1' when neither browser is found, ':lx1:lxc:lxe' when both are.
        Dim t As String = ":" & FeatureTag
        Try
            ' Probe failures are swallowed, so an error only drops the browser tags. The feature
            ' tag is always present.
            If FindChrome() IsNot Nothing Then t &= ":" & ChromeTag
            If FindEdge() IsNot Nothing Then t &= ":" & EdgeTag
        Catch ex As Exception
        End Try
        Return t
    End Function

    ''' <summary>상대가 보낸 항목 키 실행. 알려진 키면 처리(True). 실패는 err 에 (한글).</summary>
    Public Shared Function TryRun(ByVal key As String, ByRef err As String) As Boolean
        ' err is cleared first so a caller reusing the variable never sees a stale message.
        err = Nothing
        ' Normalizes the key so ' NotePad ' and 'notepad' match. A Nothing key becomes empty and
        ' fails the lookup below.
        Dim k = If(key, "").Trim().ToLowerInvariant()
        Dim known As Boolean = False
        ' Separator entries have Nothing keys and never match.
        For Each en In Entries
            If en.Key IsNot Nothing AndAlso en.Key = k Then known = True
        Next
        ' False means only 'unknown key'. From here on the function always returns True and
        ' reports problems, and gatherwin's result text, through err.
        If Not known Then Return False
        ' The label is fetched before the Try so the failure message can name the item.
        Dim label As String = TextOf(k)
        Try
            Select Case k
                Case "notepad"
                    Start("notepad.exe")
                Case "explorer"
                    ' 엔택스CS 설치(업데이트) 폴더만 연다. 못 찾으면 일반 탐색기.
                    Dim efDir As String = FindLanvibexFolder()
                    ' The path is quoted so a folder containing spaces reaches explorer as one
                    ' argument.
                    If efDir IsNot Nothing Then Start("explorer.exe", """" & efDir & """") Else Start("explorer.exe")
                Case "mspaint"
                    Start("mspaint.exe")
                Case "cmd"
                    ' 관리자 권한 없이 사용자 폴더에서 연다.
                    Dim cmdPsi As New ProcessStartInfo(SysTool("cmd.exe"))
                    cmdPsi.UseShellExecute = True : cmdPsi.WorkingDirectory = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                    Process.Start(cmdPsi)
                Case "browser"
                    Start(HomePage)
                Case "chrome"
                    Dim chromeExe As String = FindChrome()
                    ' A missing browser is still a known key, so this returns True with a message
                    ' instead of False.
                    If chromeExe Is Nothing Then err = PeerPcWord() & "에 크롬이 없습니다." : Return True
                    Start(chromeExe, HomePage)
                Case "edge"
                    ' 설치된 Edge 경로 → 없으면 microsoft-edge: 프로토콜.
                    Dim edgeExe As String = FindEdge()
                    ' With no executable found, the protocol URI is started through the shell
                    ' instead.
                    If edgeExe IsNot Nothing Then Start(edgeExe, HomePage) Else Start("microsoft-edge:" & HomePage)
                Case "controlpanel"
                    Start("control.exe")
                Case "taskmgr"
                    Start(SysTool("taskmgr.exe"))
                Case "printers"
                    ' The second argument is the control.exe fallback that OpenSettings uses.
                    OpenSettings("ms-settings:printers", "printers")
                Case "display"
                    OpenSettings("ms-settings:display", "desk.cpl")
                Case "programs"
                    Start("control.exe", "appwiz.cpl")
                Case "msinfo"
                    Start(SysTool("msinfo32.exe"))
                Case "eventvwr"
                    Start(SysTool("eventvwr.exe"))
                Case "winupdate"
                    OpenSettings("ms-settings:windowsupdate", "/name Microsoft.WindowsUpdate")
                Case "gatherwin"
                    ' GatherWindows always returns a message, so err is set here even on success.
                    err = GatherWindows()
            End Select
        Catch ex As Exception
            ' Any exception from a start call lands here, for example a file the shell cannot
            ' find.
            err = label & " 실행 실패: " & ex.Message
        End Try
        Return True
    End Function

    ''' <summary>고객 PC의 엔택스CS 설치 폴더(LanvibexCS.exe 가 있는) 경로, 없으면 Nothing.</summary>
    ' 실행 중인 LanvibexCS.exe 의 경로에서 폴더를 얻는다.
    Private Shared Function FindLanvibexFolder() As String
        ' A running process is checked first, because its main module path gives the folder
        ' actually in use.
        Try
            For Each p As Process In Process.GetProcessesByName("LanvibexCS")
                Try
                    ' MainModule can throw for a process of another bitness or one without access.
                    ' The inner Catch then moves on to the next process.
                    Dim fn = p.MainModule.FileName
                    If Not String.IsNullOrEmpty(fn) Then Return Path.GetDirectoryName(fn)
                Catch ex As Exception
                Finally
                    ' Finally also runs on the Return above, so the process being returned from is
                    ' disposed too.
                    p.Dispose()
                End Try
            Next
        Catch ex As Exception
        End Try
        ' 실행 중 아니면 흔한 설치 위치 LanvibexCS.exe 로 폴더 판정
        Dim roots As New List(Of String) : Try : roots.Add(AppDomain.CurrentDomain.BaseDirectory) : Catch ex As Exception : End Try
        ' Candidate order is the app base folder, two fixed C: folders, then the two Program Files
        ' roots. The first folder containing the executable wins.
        roots.Add("C:\엔택스CS") : roots.Add("C:\LanvibexCS")
        For Each r As String In New String() {Environment.GetEnvironmentVariable("ProgramFiles(x86)"), Environment.GetEnvironmentVariable("ProgramFiles")}
            If Not String.IsNullOrEmpty(r) Then roots.Add(Path.Combine(r, "엔택스CS")) : roots.Add(Path.Combine(r, "LanvibexCS"))
        Next
        For Each p As String In roots
            Try
                ' TrimEnd drops the trailing separator that BaseDirectory carries, so every result
                ' has the same shape.
                If Not String.IsNullOrEmpty(p) AndAlso File.Exists(Path.Combine(p, "LanvibexCS.exe")) Then Return p.TrimEnd("\"c)
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps a key to its menu label for error messages. An unmatched key is returned unchanged.
    ''' </summary>
    Private Shared Function TextOf(ByVal key As String) As String
        For Each en In Entries
            If en.Key = key Then Return en.Text
        Next
        Return key
    End Function

    ''' <summary>
    ''' Shell execute lets this one helper open executables, control panel names and URIs such as
    ''' ms-settings: or web links.
    ''' </summary>
    Private Shared Sub Start(ByVal file As String, Optional ByVal args As String = Nothing)
        Dim psi As New ProcessStartInfo(file) With {.UseShellExecute = True}
        If Not String.IsNullOrEmpty(args) Then psi.Arguments = args
        Process.Start(psi)
    End Sub

    ' ms-settings: 처럼 Windows 10+ 에서만 동작하는 설정 페이지를 연다. Windows 7 은 이런
    ' URI 핸들러가 없어 실패하므로 구형 control.exe(동일 작업의 제어판 applet) 로 대신한다.
    Private Shared Sub OpenSettings(ByVal uri As String, ByVal controlArgs As String)
        ' On Windows 10 or later the URI is tried first. A throwing Start falls through to the
        ' control.exe path, and so does any older or unknown version.
        If IsWin10OrLater() Then
            Try
                Start(uri)
                Return
            Catch
            End Try
        End If
        Start("control.exe", controlArgs)
    End Sub

    Private Shared Function IsWin10OrLater() As Boolean
        Try
            ' CurrentMajorVersionNumber exists only from Windows 10 on, so a missing value or key
            ' counts as an older system.
            Using k = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                Dim v = If(k IsNot Nothing, k.GetValue("CurrentMajorVersionNumber"), Nothing)
                Return v IsNot Nothing AndAlso CInt(v) >= 10
            End Using
        Catch
            Return False
        End Try
    End Function

    ' 64비트 OS에서 32비트 프로세스로 실행 중이면 System32 가 SysWOW64 로 리다이렉션되므로
    ' 64비트 시스템 폴더 별칭(Sysnative) 경로를 반환. 없으면 exe 그대로.
    Private Shared Function SysTool(ByVal exe As String) As String
        Try
            ' Only a 32-bit process on a 64-bit OS can see Sysnative. In every other case the bare
            ' name is returned and resolved by the shell search path.
            If Environment.Is64BitOperatingSystem AndAlso Not Environment.Is64BitProcess Then
                Dim p = Path.Combine(Environment.GetEnvironmentVariable("windir"), "Sysnative", exe)
                If File.Exists(p) Then Return p
            End If
        Catch
        End Try
        Return exe
    End Function

    ' --- PC에 설치된 브라우저 exe 경로 (크롬/엣지 바로실행용) ---
    ' App Paths 레지스트리 키가 있으면 그 값(실경로), 없으면 흔한 설치 위치, 못 찾으면 Nothing.
    Private Shared Function FindChrome() As String
        Return FindApp("chrome.exe", "Google\Chrome\Application\chrome.exe")
    End Function

    Private Shared Function FindEdge() As String
        Return FindApp("msedge.exe", "Microsoft\Edge\Application\msedge.exe")
    End Function

    Private Shared Function FindApp(ByVal exe As String, ByVal relPath As String) As String
        ' Search order is HKCU 64-bit view, HKCU 32-bit, HKLM 64-bit, HKLM 32-bit, then the
        ' install folders. The first path that exists on disk wins.
        Dim sub_ As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & exe
        For Each hive As RegistryHive In New RegistryHive() {RegistryHive.CurrentUser, RegistryHive.LocalMachine}
            For Each view As RegistryView In New RegistryView() {RegistryView.Registry64, RegistryView.Registry32}
                Try
                    Using hk = RegistryKey.OpenBaseKey(hive, view)
                        Using sk = hk.OpenSubKey(sub_)
                            ' The key's default value holds the executable path, sometimes wrapped
                            ' in quotes.
                            Dim v = TryCast(If(sk IsNot Nothing, sk.GetValue(""), Nothing), String)
                            If Not String.IsNullOrEmpty(v) Then
                                v = v.Trim(""""c)
                                ' A registry entry pointing at a deleted file is skipped rather
                                ' than returned.
                                If File.Exists(v) Then Return v
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                End Try
            Next
        Next
        ' ProgramW6432 gives the 64-bit Program Files folder even to a 32-bit process, whose
        ' ProgramFiles points at the x86 folder. LocalApplicationData covers per-user installs.
        For Each root As String In New String() {Environment.GetEnvironmentVariable("ProgramW6432"), Environment.GetEnvironmentVariable("ProgramFiles(x86)"), Environment.GetEnvironmentVariable("ProgramFiles"), Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)}
            Try
                If String.IsNullOrEmpty(root) Then Continue For
                Dim p As String = Path.Combine(root, relPath)
                If File.Exists(p) Then Return p
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    ' 화면에 표시할 상대 PC 호칭 — 프로세스 이름(RemoteChat)으로 판별한다.
    Private Shared Function PeerPcWord() As String
        Try
            ' Any failure reading the process name falls back to the customer wording.
            If Process.GetCurrentProcess().ProcessName.StartsWith("RemoteChat", StringComparison.OrdinalIgnoreCase) Then Return "상대 PC"
        Catch
        End Try
        Return "고객 PC"
    End Function

    ' --- 화면 밖으로 나간 엔택스CS 계열 창을 모니터 안으로 모으기 ---
    ' 기준 모니터 = 화면에 보이는 가장 큰 엔택스CS 창이 가장 많이 겹치는 모니터.
    ' 화면 밖 창은 가장 많이 겹치는 모니터(없으면 기준 모니터) 가운데로 옮기고,
    ' 모니터보다 큰 창은 모니터 크기로 줄인다. 포커스·Z순서는 바꾸지 않는다.
    Private Shared Function GatherWindows() As String
        ' Zero means 'no previous context' and makes the Finally block skip the restore.
        Dim prevDpi As IntPtr = IntPtr.Zero
        ' -4 is the per-monitor-aware V2 context, so the window and monitor rectangles below come
        ' in physical pixels on mixed-DPI setups. The API is absent on older Windows, and that
        ' failure is ignored.
        Try : prevDpi = SetThreadDpiAwarenessContext(New IntPtr(-4)) : Catch ex As Exception : End Try
        Try
            Dim works As New List(Of Rectangle)
            Dim bestMon As Rectangle = Rectangle.Empty
            Dim pids As New HashSet(Of Integer)
            Dim wins As New List(Of IntPtr)
            ' Collects the process ids of every name in GatherProcesses. The Process objects are
            ' only needed for their Id and are disposed right away.
            For Each n In GatherProcesses
                For Each p As Process In Process.GetProcessesByName(n)
                    pids.Add(p.Id) : p.Dispose()
                Next
            Next
            If pids.Count = 0 Then Return PeerPcWord() & "에 실행 중인 엔택스CS 가 없습니다."
            ' 1) 모니터 → 작업영역 (주 모니터 기억)
            EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero,
                Function(hMon As IntPtr, hdc As IntPtr, lprc As IntPtr, lp As IntPtr) As Boolean
                    ' cbSize must be set before GetMonitorInfo, or the call fails.
                    Dim mi As New MONITORINFO() : mi.cbSize = Marshal.SizeOf(GetType(MONITORINFO))
                    If GetMonitorInfo(hMon, mi) Then
                        ' Work areas exclude taskbars, so a moved window never lands under one.
                        works.Add(mi.rcWork.ToRectangle())
                        If (mi.dwFlags And 1) <> 0 Then bestMon = mi.rcWork.ToRectangle()
                    End If
                    Return True
                End Function, IntPtr.Zero)
            If works.Count = 0 Then Return "모니터 정보를 읽지 못했습니다."
            ' If no monitor carried the primary flag, the first enumerated work area becomes the
            ' fallback.
            If bestMon.IsEmpty Then bestMon = works(0)
            ' 2) 엔택스CS 창 열거 (보이는 창, 툴 창 제외)
            EnumWindows(Function(h As IntPtr, lp As IntPtr) As Boolean
                            Dim pid As Integer : GetWindowThreadProcessId(h, pid)
                            ' Only top-level windows are enumerated. Hidden windows and windows
                            ' with the tool-window extended style are left out.
                            If pids.Contains(pid) AndAlso IsWindowVisible(h) AndAlso (GetWindowLong(h, -20) And &H80) = 0 Then wins.Add(h)
                            Return True
                        End Function, IntPtr.Zero)
            ' 3) 기준 모니터: 화면에 보이는 창 중 가장 큰 창이 가장 많이 겹치는 모니터
            Dim repRc As Rectangle = bestMon : Dim repArea As Integer = 0
            For Each w In wins
                Dim rc As RECT
                If GetWindowRect(w, rc) Then
                    Dim r As Rectangle = rc.ToRectangle(), a As Integer = r.Width * r.Height
                    Dim b As Rectangle = BestMonitor(r, works)
                    ' Strict greater-than keeps the first window when areas are equal. A window
                    ' counts only if IsShown says it is already on screen.
                    If a > repArea AndAlso Not b.IsEmpty AndAlso IsShown(r, works) Then repArea = a : repRc = b
                End If
            Next
            ' 4) 화면에 보이지 않는 창만 옮긴다
            Dim moved As Integer = 0
            For Each w In wins
                ' length must hold the structure size before GetWindowPlacement is called.
                Dim pl As New WINDOWPLACEMENT() With {.length = Marshal.SizeOf(GetType(WINDOWPLACEMENT))}
                If GetWindowPlacement(w, pl) Then
                    ' 최소화(2·6·7) 창은 화면 밖 좌표이므로 복원 위치(rcNormal)로 판단
                    Dim minimized As Boolean = (pl.showCmd = 2 OrElse pl.showCmd = 6 OrElse pl.showCmd = 7)
                    Dim rc As Rectangle
                    If minimized Then
                        rc = pl.rcNormal.ToRectangle()
                    Else
                        Dim wr As RECT
                        If Not GetWindowRect(w, wr) Then Continue For
                        rc = wr.ToRectangle()
                    End If
                    ' Windows smaller than 60 by 30 are ignored, as are windows IsShown already
                    ' accepts.
                    If rc.Width >= 60 AndAlso rc.Height >= 30 AndAlso Not IsShown(rc, works) Then
                        ' A window that overlaps no work area goes to the representative monitor.
                        Dim mon As Rectangle = BestMonitor(rc, works) : If mon.IsEmpty Then mon = repRc
                        ' 모니터보다 큰 창은 모니터 크기로 줄이고 모니터 가운데에 둔다
                        Dim w0 = Math.Min(rc.Width, mon.Width)
                        Dim h0 = Math.Min(rc.Height, mon.Height)
                        ' Example: work area 0,0,1920,1040 and a 2400x800 window give w0=1920 and
                        ' h0=800, so the target is (0,120).
                        Dim target As New Rectangle(mon.X + (mon.Width - w0) \ 2, mon.Y + (mon.Height - h0) \ 2, w0, h0)
                        ' The placement is changed instead of the live rectangle, so minimized
                        ' windows stay minimized and reopen at the target.
                        If minimized OrElse pl.showCmd = 3 Then
                            ' 최소화·최대화 창은 복원 위치(rcNormal)를 옮긴다
                            pl.rcNormal = New RECT() With {.Left = target.Left, .Top = target.Top, .Right = target.Right, .Bottom = target.Bottom}
                            If pl.showCmd = 3 Then
                                ' 최대화 창은 일반 상태로 한 번 적용해 옮긴 뒤 다시 최대화
                                pl.showCmd = 1
                                ' Applying the normal state first moves the window onto the target
                                ' monitor, so the re-maximize then fills that monitor.
                                SetWindowPlacement(w, pl)
                                pl.showCmd = 3
                            End If
                            SetWindowPlacement(w, pl)
                        Else
                            ' 일반 창: 20(NOZORDER|NOACTIVATE)은 Z순서·포커스 불변.
                            SetWindowPos(w, IntPtr.Zero, target.X, target.Y, target.Width, target.Height, 20)
                        End If
                        ' Counts every window that reached a move call.
                        moved += 1
                    End If
                End If
            Next
            If moved = 0 Then Return "엔택스CS 창은 모두 화면 안에 있습니다. (옮긴 창 없음)"
            Return "엔택스CS 창 " & moved & "개를 보이는 모니터 안으로 옮겼습니다."
        Finally
            ' 스레드 DPI 컨텍스트 원복
            Try
                ' Restores the thread's previous DPI context on every exit, including early
                ' returns, so the caller's thread is not left switched.
                If prevDpi <> IntPtr.Zero Then SetThreadDpiAwarenessContext(prevDpi)
            Catch
            End Try
        End Try
    End Function

    ' 창이 충분히 화면 안에 보이는가: 제목줄이 보이고 넓이의 1/3 이상이 화면 안. (IsWindowVisible 과 별개 — 화면 밖도 visible.)
    Private Shared Function IsShown(ByVal rc As Rectangle, ByVal works As List(Of Rectangle)) As Boolean
        ' The strip is the top 30 pixels, or the whole window if it is shorter.
        Dim top As New Rectangle(rc.X, rc.Y, rc.Width, Math.Min(30, rc.Height))  ' 제목줄쯤
        Dim shown As Boolean = False : Dim interA As Long = 0
        For Each wk In works
            Dim tp = Rectangle.Intersect(wk, top)
            ' The title strip must fall on a single monitor by at least 100 by 20 pixels, shrunk
            ' to the window's own size when it is smaller.
            If tp.Width >= Math.Min(100, rc.Width) AndAlso tp.Height >= Math.Min(20, top.Height) Then shown = True
            Dim it = Rectangle.Intersect(wk, rc) : If Not it.IsEmpty Then interA += CLng(it.Width) * it.Height
        Next
        ' Example: a 900x600 window at x=-700 on a monitor starting at 0 passes the strip test
        ' with 200 by 30 visible. But 200*600*3=360000 < 540000, so it is not shown and gets
        ' moved. Long math avoids overflow on large rectangles.
        Return shown AndAlso interA * 3 >= CLng(rc.Width) * rc.Height
    End Function

    ' rc 와 겹치는 넓이가 가장 큰 모니터 작업영역(없으면 빈 사각형).
    Private Shared Function BestMonitor(ByVal rc As Rectangle, ByVal works As List(Of Rectangle)) As Rectangle
        ' Strict greater-than keeps the earlier monitor on ties and returns Empty when nothing
        ' overlaps.
        Dim b As Rectangle = Rectangle.Empty : Dim ba As Long = 0
        For Each wk In works
            Dim it = Rectangle.Intersect(wk, rc)
            Dim a As Long = If(it.IsEmpty, 0, CLng(it.Width) * it.Height)
            If a > ba Then ba = a : b = wk
        Next
        Return b
    End Function

#Region " Win32 "
    ''' <summary>
    ''' The callbacks passed to EnumWindows and EnumDisplayMonitors are lambdas used only during the
    ''' synchronous call.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="EnumWindows")>
    Private Shared Function EnumWindows(cb As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="EnumDisplayMonitors")>
    Private Shared Function EnumDisplayMonitors(hdc As IntPtr, clip As IntPtr, cb As MonitorEnumProc, lParam As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetMonitorInfo")>
    Private Shared Function GetMonitorInfo(hMon As IntPtr, ByRef mi As MONITORINFO) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef pid As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="IsWindowVisible")>
    Private Shared Function IsWindowVisible(hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
    Private Shared Function GetWindowRect(hWnd As IntPtr, ByRef rc As RECT) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowPlacement")>
    Private Shared Function GetWindowPlacement(hWnd As IntPtr, ByRef wp As WINDOWPLACEMENT) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPlacement")>
    Private Shared Function SetWindowPlacement(hWnd As IntPtr, ByRef wp As WINDOWPLACEMENT) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowPos")>
    Private Shared Function SetWindowPos(hWnd As IntPtr, after As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As Integer) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindow")>
    Private Shared Function GetWindow(hWnd As IntPtr, cmd As Integer) As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(hWnd As IntPtr, index As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="SetThreadDpiAwarenessContext")>
    Private Shared Function SetThreadDpiAwarenessContext(ctx As IntPtr) As IntPtr
    End Function
    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean
    Private Delegate Function MonitorEnumProc(hMon As IntPtr, hdc As IntPtr, lprc As IntPtr, lParam As IntPtr) As Boolean
    Private Structure RECT
        Public Left As Integer : Public Top As Integer : Public Right As Integer : Public Bottom As Integer
        Public Function ToRectangle() As Rectangle
            ' Win32 rectangles store edges, and FromLTRB turns them into width and height; for
            ' example 100,50,300,250 becomes 200x200.
            Return Rectangle.FromLTRB(Left, Top, Right, Bottom)
        End Function
    End Structure
    Private Structure MONITORINFO
        Public cbSize As Integer : Public rcMonitor As RECT : Public rcWork As RECT : Public dwFlags As Integer
    End Structure
    ''' <summary>
    ''' Field order mirrors the Win32 WINDOWPLACEMENT layout, which GetWindowPlacement and
    ''' SetWindowPlacement read and write by reference.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure WINDOWPLACEMENT
        Public length As Integer : Public flags As Integer : Public showCmd As Integer
        Public ptMinX As Integer : Public ptMinY As Integer : Public ptMaxX As Integer : Public ptMaxY As Integer
        Public rcNormal As RECT
    End Structure
#End Region

    Private NotInheritable Class Entry
        ''' <summary>
        ''' Glyph is held as a one-character string and Tint as an opaque Color.
        ''' </summary>
        Public Key, Text As String, Legacy As Boolean, Glyph As String, Tint As Color
        Public Sub New(ByVal key As String, ByVal text As String, Optional ByVal legacy As Boolean = False, Optional ByVal glyph As Integer = 0, Optional ByVal tint As Integer = 0)
            Me.Key = key : Me.Text = text : Me.Legacy = legacy
            Me.Glyph = ChrW(glyph)                          ' 0 이면 '\0'(글리프 없음)
            ' Color.FromArgb(Integer) takes alpha from the top byte, which is zero for these RGB
            ' values, so alpha is forced to 255.
            Me.Tint = Color.FromArgb(255, Color.FromArgb(tint))
        End Sub
    End Class

    ''' <summary>상대 클라 capability — 원격 메뉴 항목 활성 판정용.</summary>
    Public NotInheritable Class PeerCaps
        Public Extended As Boolean            ' :lx1 — 확장 바로실행
        Public Chrome As Boolean              ' :lxc — 크롬 실행
        Public Edge As Boolean                ' :lxe — 엣지 실행
        ''' <summary>hello 태그 목록에서 생성.</summary>
        Public Shared Function FromParts(ByVal parts As IEnumerable(Of String)) As PeerCaps
            Dim c As New PeerCaps
            ' Nothing yields all flags False, which BuildMenu treats as an old peer.
            If parts Is Nothing Then Return c
            For Each p In parts
                ' Parts are compared trimmed and without colons. Empty or unknown parts are
                ' ignored, and duplicates do no harm.
                Select Case (If(p, "")).Trim()
                    Case FeatureTag : c.Extended = True
                    Case ChromeTag : c.Chrome = True
                    Case EdgeTag : c.Edge = True
                End Select
            Next
            Return c
        End Function
    End Class

    ''' <summary>
    ''' 메뉴 생성. send = 선택한 항목 키를 상대로 보내는 콜백.
    ''' </summary>
    Public Shared Function BuildMenu(ByVal caps As PeerCaps, ByVal send As Action(Of String), Optional ByVal dark As Boolean = False, Optional ByVal peerName As String = Nothing) As ContextMenuStrip
        ' peerName = 상대 호칭. 비면 "고객 PC". caps Nothing = 구버전(빈 태그).
        Dim nm As String = If(String.IsNullOrWhiteSpace(peerName), "고객 PC", peerName.Trim() & "님 컴")
        ' The upd suffix marks items an old peer cannot run.
        Dim upd As String = If(String.IsNullOrWhiteSpace(peerName), "  (고객 프로그램 업데이트 후)", "  (상대 엔택스CS 업데이트 후)")
        ' No caps means every flag is False, so only Legacy entries stay enabled.
        If caps Is Nothing Then caps = New PeerCaps()
        Dim menu As New ContextMenuStrip With {.ShowImageMargin = True, .ImageScalingSize = New Drawing.Size(IconSize, IconSize)}
        Dim header As New ToolStripLabel(nm & "에서 바로 실행")
        menu.Items.Add(header)
        For Each en In Entries
            If en.Key Is Nothing Then
                menu.Items.Add(New ToolStripSeparator()) : Continue For
            End If
            Dim key As String = en.Key
            Dim one As New ToolStripMenuItem(en.Text)
            one.Image = MakeIcon(en, dark)
            one.ImageScaling = ToolStripItemImageScaling.None
            ' The legacy check runs first, so on an old peer a browser item shows the update hint
            ' rather than the 'not installed' hint.
            If Not caps.Extended AndAlso Not en.Legacy Then
                one.Enabled = False : one.Text = en.Text & upd  ' legacy 항목(구버전 지원)은 그대로
            ElseIf key = "chrome" AndAlso Not caps.Chrome Then
                one.Enabled = False : one.Text = en.Text & "  (" & nm & "에 없음)"
            ElseIf key = "edge" AndAlso Not caps.Edge Then
                one.Enabled = False : one.Text = en.Text & "  (" & nm & "에 없음)"
            End If
            ' The handler sends this entry's own key, which is the string TryRun expects on the
            ' other side.
            AddHandler one.Click, Sub() send(key)
            menu.Items.Add(one)
        Next
        ' The shared ChatView.MenuDark flag is saved, then set to this menu's theme while
        ' StyleMenu runs.
        Dim _sm As Boolean = ChatView.MenuDark : ChatView.MenuDark = dark : ChatView.StyleMenu(menu)
        ' 항목 전폭 유지(StyleMenu 기본 패딩 축소분 복원)
        For Each item As ToolStripItem In menu.Items
            ' Runs after StyleMenu so these paddings override its smaller defaults.
            If TypeOf item Is ToolStripMenuItem Then item.Padding = New Padding(2, 4, 16, 4)
        Next
        header.Padding = New Padding(8, 2, 8, 6)      ' 헤더 — 좌우 여백과 아래쪽 간격
        ' The flag is reapplied on each opening because another menu may have changed it since
        ' build. Closed restores the value captured at build time.
        AddHandler menu.Opening, Sub(s, e) ChatView.MenuDark = dark
        AddHandler menu.Closed, Sub(s, e) ChatView.MenuDark = _sm
        ' 폐기 시 항목 비트맵 Dispose
        AddHandler menu.Disposed, Sub(s, e) DisposeIcons(menu)
        Return menu
    End Function

    ''' <summary>
    ''' 메뉴 항목 아이콘. Segoe MDL2 Assets 글리프를 테마별 연한 틴트 배경 위에 렌더한다
    ''' (다크=브랜드 색을 35% 밝게, 라이트=브랜드 색 그대로).
    ''' </summary>
    Private Shared Function MakeIcon(ByVal en As Entry, ByVal dark As Boolean) As Drawing.Image
        If en.Glyph Is Nothing Then Return Nothing
        Try
            ' GDI+ silently substitutes a missing font family, so a name mismatch means the glyph
            ' font is not installed and a fallback symbol font is used instead.
            If sGlyphFont Is Nothing Then
                sGlyphFont = New Drawing.Font("Segoe MDL2 Assets", 10.5!, FontStyle.Regular, GraphicsUnit.Point)
                If sGlyphFont.Name <> "Segoe MDL2 Assets" Then sGlyphFont = New Drawing.Font("Segoe UI Symbol", 10.0!)
            End If
            Dim bmp As New Drawing.Bitmap(IconSize, IconSize)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.SmoothingMode = SmoothingMode.AntiAlias : g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                ' A 23x23 path keeps the rounded edge inside the 24-pixel bitmap.
                Using rp = ChatComposer.RoundRect(New Rectangle(0, 0, 23, 23), 7)   ' 테마별 연한 틴트 배경
                    ' Background alpha is 64 on dark and 36 on light, which keeps the tint faint
                    ' behind the glyph.
                    Using bg = New SolidBrush(Color.FromArgb(If(dark, 64, 36), en.Tint))
                        g.FillPath(bg, rp)
                    End Using
                End Using
                Dim gc As Color = If(dark, Lighten(en.Tint, 0.35), en.Tint)              ' 다크=밝게 35% / 라이트=브랜드색
                Using b As New SolidBrush(gc), sf As New StringFormat
                    sf.Alignment = StringAlignment.Center : sf.LineAlignment = StringAlignment.Center
                    ' The layout rectangle starts one pixel down, shifting the centered glyph
                    ' slightly lower.
                    g.DrawString(en.Glyph, sGlyphFont, b, New RectangleF(0, 1, 24, 24), sf)
                End Using
            End Using
            Return bmp
        Catch ex As Exception
            ' Any drawing failure leaves the item without an icon instead of breaking the menu.
            Return Nothing
        End Try
    End Function

    Private Shared Function Lighten(ByVal c As Color, ByVal amount As Double) As Color
        ' Moves each channel the given fraction toward 255; for example R=59 with 0.35 gives
        ' 59+CInt(196*0.35)=59+69=128. The result is opaque.
        Return Color.FromArgb(c.R + CInt((255 - c.R) * amount), c.G + CInt((255 - c.G) * amount), c.B + CInt((255 - c.B) * amount))
    End Function

    Private Shared Sub DisposeIcons(ByVal menu As ToolStrip)
        Try
            For Each item As ToolStripItem In menu.Items
                ' Only item images are disposed; the shared glyph font stays cached.
                If item.Image IsNot Nothing Then item.Image.Dispose()
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
