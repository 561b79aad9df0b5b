' Derives deterministic peer IDs by hashing a prefixed, pipe-joined string and keeping the first
' 16 bytes of its SHA-256 digest as 32 lowercase hex characters. Each ID is 35 characters: a
' 3-character prefix and the hex.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' 결정적 피어 ID 파생 — 형식 `<prefix>-<hex>`.
''' 여기서 <prefix>-<32 hex>(SHA-256 앞 16바이트) = 35자. 같은 "입력"을 두 곳에서 같은 결과로 얻어야 짝이 맞는다:
'''  - Remote Server 클라이언트  = `rs-…`
'''  - 스탠바이(도우미 야간대기) = `sb-…`
''' 같은 입력 → 같은 방·같은 id.
''' </summary>
Public NotInheritable Class P2PIds
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Remote Server 클라이언트 id — "rsupport|<agentName>|<port>" 문자열을 SHA-256(UTF-8).
    ''' 스탠바이 id(sb-…)와 다른 해시 도메인("rsupport|" 머리말)이라 교차 불가.
    ''' </summary>
    Public Shared Function AgentId(ByVal agentName As String, ByVal port As Integer) As String
        ' Nothing and surrounding spaces are normalised, so Nothing and empty give the same ID, as
        ' do " pc1 " and "pc1". Invariant formatting keeps the port free of culture separators.
        Return "rs-" & Hash("rsupport|" & If(agentName, "").Trim() & "|" & port.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' 스탠바이 id = "standby|<강사실명>|<IP>|<포트>".
    ''' 강사실+내부 IP+포트로 유니크하게 식별. 다른 머리말("standby|" vs "rsupport|")이라 AgentId와 교차 불가.
    ''' </summary>
    Public Shared Function StandbyId(ByVal staffName As String, ByVal localIp As String, ByVal port As Integer) As String
        Return "sb-" & Hash("standby|" & If(staffName, "").Trim() & "|" & If(localIp, "").Trim() & "|" & port.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Hash(ByVal s As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim b = sha.ComputeHash(Encoding.UTF8.GetBytes(s))
            Dim sb As New StringBuilder()
            ' Only bytes 0 to 15 of the 32-byte digest are used, each as two lowercase hex digits,
            ' so a byte 0x0A becomes 0a.
            For i As Integer = 0 To 15
                sb.Append(b(i).ToString("x2"))
            Next
            Return sb.ToString()   ' 32자 hex
        End Using
    End Function
End Class
