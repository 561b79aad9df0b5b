' Reads rendezvous settings from a per-user registry subkey each time a property is read, and
' turns them into the server endpoint. ReadReg supplies the raw trimmed text or a default.
' Enabled, Host and Port interpret that text, and ResolveServer combines Host and Port into an
' IPv4 endpoint, or Nothing when none is found.
''' <summary>
''' 집약-client 설정 (Rendezvous/P2P) — 레지스트리에서 읽음.
'''  - 경로: HKEY_CURRENT_USER\Software\LanvibexCS\Rendezvous
'''  - Enabled : "1"(기본) / "0" 이면 집약 비활성(= 옛 동작)
'''  - Host    : rendezvous+TURN 서버 호스트명 (기본 DefaultHost)
'''  - Port    : 포트 (기본 7443)
'''  값은 호스트명(DNS)으로 두어 서버 이전 시 코드/배포 변경 없이 재기동만으로 됩니다.
''' </summary>
Public NotInheritable Class P2PConfig
    Public Const DefaultHost As String = "www.lanvibex.co.kr"   ' 운영 호스트
    Public Const DefaultPort As Integer = 7443
    Public Const ProtocolVersion As String = "1"
    Private Const RegKey As String = "Software\LanvibexCS\Rendezvous"

    Private Sub New()
    End Sub

    ''' <summary>false 이면 집약 경로 완전 비활성 → 전부 off 상태와 동일(옛 동작).</summary>
    Public Shared ReadOnly Property Enabled As Boolean
        Get
            ' Only the exact text 0 disables. A missing value, empty text or anything else, such
            ' as false, keeps it enabled.
            Return Not ReadReg("Enabled", "1") = "0"
        End Get
    End Property

    Public Shared ReadOnly Property Host As String
        Get
            Return ReadReg("Host", DefaultHost)
        End Get
    End Property

    Public Shared ReadOnly Property Port As Integer
        Get
            Dim v As Integer
            ' Non-numeric or out-of-range text falls back to the default: 70000, 0 and a missing
            ' value all give 7443.
            If Integer.TryParse(ReadReg("Port", ""), v) AndAlso v > 0 AndAlso v < 65536 Then Return v
            Return DefaultPort
        End Get
    End Property

    Private Shared Function ReadReg(ByVal name As String, ByVal def As String) As String
        ' Any failure to open or read the key, such as denied access, is swallowed and yields the
        ' default.
        Try
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegKey)
                If k IsNot Nothing Then
                    Dim v = k.GetValue(name)
                    ' Whitespace-only values count as absent.
                    If v IsNot Nothing AndAlso v.ToString().Trim().Length > 0 Then Return v.ToString().Trim()
                End If
            End Using
        Catch ex As Exception
        End Try
        Return def
    End Function

    ''' <summary>
    ''' 서버 호스트명→IPv4→IPEndPoint. DNS/해석 실패는 Nothing으로 삼켜(="off" 상태) 호출부가 기존 경로로 진행.
    ''' </summary>
    Public Shared Function ResolveServer() As System.Net.IPEndPoint
        Dim host = P2PConfig.Host
        Dim ip As System.Net.IPAddress = Nothing
        ' A literal IPv4 address is used as it is. An IPv6 literal or a hostname goes through DNS,
        ' and only the first IPv4 result is kept.
        If Not System.Net.IPAddress.TryParse(host, ip) OrElse ip.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
            ip = Nothing
            Try
                For Each a In System.Net.Dns.GetHostAddresses(host)
                    If a.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                        ip = a
                        Exit For
                    End If
                Next
            Catch ex As Exception
                P2PLog.Write("서버 주소 찾기 실패 " & host & " : " & ex.Message)
            End Try
        End If
        ' Reached when DNS throws, which is logged, or when DNS returns no IPv4 address, which is
        ' not logged.
        If ip Is Nothing Then Return Nothing
        Return New System.Net.IPEndPoint(ip, Port)
    End Function
End Class
