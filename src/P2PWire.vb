' Builds headers for hole-punch UDP packets: a magic byte, a kind byte and an 8-byte tag, 10 bytes
' in all. TagFromTok produces the tag that Make writes, and ParseEndPoint turns "ip:port" text
' into endpoints.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' 직결(P2P) UDP 와이어 포맷(HolePunchUdp 컨벤션). 상대편과 비트 단위 일치해야 한다.
''' 패킷: <c>Magic(1)=0xE7 | Kind(1) | Tag(8)=sha256(tok)[0:8] | Body</c>. 포트/IP 는 UDP 에 있음.
''' </summary>
Friend NotInheritable Class P2PWire
    Public Const Magic As Byte = &HE7
    Public Const HeadLen As Integer = 10
    Public Const TPunch As Byte = 1
    Public Const TPunchAck As Byte = 2
    Public Const TData As Byte = 3
    Public Const TAck As Byte = 4
    Public Const TPing As Byte = 5
    Public Const TPong As Byte = 6
    Public Const TClose As Byte = 7

    Private Sub New()
    End Sub

    ''' <summary>헤더 생성. bodyLen 만큼 본문 칸을 비워 반환(호출부가 HeadLen 위치부터 채움).</summary>
    Public Shared Function Make(ByVal kind As Byte, ByVal tag As ULong, ByVal bodyLen As Integer) As Byte()
        ' The array has HeadLen + bodyLen bytes. For example, bodyLen 4 gives 14 bytes, with a
        ' zeroed body at indexes 10 to 13.
        Dim p(HeadLen + bodyLen - 1) As Byte
        p(0) = Magic : p(1) = kind
        ' The tag bytes use BitConverter order, the same order TagFromTok reads, so a tag survives
        ' the round trip.
        Buffer.BlockCopy(BitConverter.GetBytes(tag), 0, p, 2, 8)
        Return p
    End Function

    ''' <summary>Tag = sha256(tok ASCII)[0:8] → little-endian UInt64.</summary>
    Public Shared Function TagFromTok(ByVal tok As String) As ULong
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToUInt64(sha.ComputeHash(Encoding.ASCII.GetBytes(If(tok, ""))), 0)
        End Using
    End Function

    ''' <summary>"ip:port" → IPEndPoint. 형식 오류면 Nothing.</summary>
    Public Shared Function ParseEndPoint(ByVal s As String) As IPEndPoint
        If String.IsNullOrEmpty(s) Then Return Nothing
        Dim i = s.LastIndexOf(":"c)
        If i <= 0 Then Return Nothing
        Dim ip As IPAddress = Nothing
        Dim port As Integer
        If IPAddress.TryParse(s.Substring(0, i), ip) AndAlso Integer.TryParse(s.Substring(i + 1), port) AndAlso port > 0 AndAlso port < 65536 Then
            Return New IPEndPoint(ip, port)
        End If
        Return Nothing
    End Function
End Class
