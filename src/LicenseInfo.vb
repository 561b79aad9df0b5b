' Fetches company and licence data for a business number from the AppHome server once, in the
' constructor, and exposes fields of the returned JSON. LoadLicenseInfo sends a GET to
' cspg/csinfo.php, decrypts the body with DeCrypt_OLD when it looks encoded, and keeps the parsed
' object in OM. Properties read OM through GetMValue, which falls back to defaults when the
' request failed or a key is absent; IsHomePageAlive reports whether parsing succeeded.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

Public Class LicenseInfo
    Private mBiznumber As String
    Private mSubnumber As String
    Public ReadOnly Property Biznumber As String
        Get
            Return mBiznumber
        End Get
    End Property
    ''' <summary>
    ''' Always "0000": the constructor sets that value whatever sn is passed.
    ''' </summary>
    Public ReadOnly Property Subumber As String
        Get
            Return mSubnumber
        End Get
    End Property

    Public Property TypedCompanyName As String = ""

    Public ReadOnly Property CompanyName As String
        Get
            ' A typed name overrides the server's value; a whitespace-only entry counts as not
            ' typed.
            If Not String.IsNullOrWhiteSpace(TypedCompanyName) Then
                Return TypedCompanyName.Trim
            End If
            Return CStr(GetMValue(OM, "companyname"))
        End Get
    End Property

    Public ReadOnly Property NotAvailableReason As String
        Get
            Return GetMValue(OM, "notavailablereason")
        End Get
    End Property

    ''' <summary>
    ''' Set only after a response parses into a JObject; an empty body, timeout or parse failure
    ''' leaves it False.
    ''' </summary>
    Private mHomePageAlive As Boolean = False
    Public ReadOnly Property IsHomePageAlive As Boolean
        Get
            Return mHomePageAlive
        End Get
    End Property

    Private OM As JObject

    Public Sub New(bn As String, sn As String)
        mBiznumber = bn
        mSubnumber = "0000"

        LoadLicenseInfo(mBiznumber, mSubnumber)
    End Sub

    Private Sub LoadLicenseInfo(bn As String, sn As String)
        Dim client As New RestClient(AppHome)
        Dim req As New RestRequest("cspg/csinfo.php", DataFormat.Json)
        req.Timeout = 10000
        ' The sub number sent is fixed at "0000", whatever sn holds.
        sn = "0000"
        req.AddParameter("mbn", bn)
        req.AddParameter("sn", sn)
        req.AddParameter("isfree", "1")
        Try
            Dim res = client.Get(req)
            Dim ret As String = res.Content
            ' An empty body leaves OM Nothing, so every property returns its default.
            If String.IsNullOrEmpty(ret) Then Return
            ' A plain reply is expected to contain "date"; a body without it that is over 30
            ' characters is treated as hex-encoded and decrypted, and a shorter one is parsed as
            ' is.
            If Not ret.Contains("date") AndAlso ret.Length > 30 Then
                ret = DeCrypt_OLD(ret, "")
            End If
            OM = JsonConvert.DeserializeObject(Of JObject)(ret)
            mHomePageAlive = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Safe when m is Nothing; the default is "" unless the caller gives one.
    ''' </summary>
    Private Function GetMValue(m As JObject, key As String, Optional DefaultValue As Object = "") As Object
        If m IsNot Nothing AndAlso m.ContainsKey(key) Then
            Return m.Item(key)
        End If
        Return DefaultValue
    End Function

    Public ReadOnly Property ServerDate As Date
        Get
            ' Falls back to today's date when the server gave no "date" key or no reply.
            Return GetMValue(OM, "date", Date.Today)
        End Get
    End Property

    ''' <summary>
    ''' The Password argument is replaced by a fixed value. The key string is the decimal character
    ''' codes of that password joined together. Each hex pair of Strg is XORed with the code of the
    ''' next key character, cycling. Example: password "A" gives key "65"; input "70" gives 0x70 Xor
    ''' 54 = 70, which is "F".
    ''' </summary>
    Public Shared Function DeCrypt_OLD(Strg As String, Password As String) As String
        ' Any failing statement is skipped, so malformed input returns partial output instead of
        ' throwing.
        On Error Resume Next
        Password = "YOUR_DECRYPT_PASSWORD"
        Dim CodeAsc As Integer
        Dim SChar1 As String
        Dim Loop1 As Long
        Dim NData1 As String
        Dim PasswordAC As String
        Dim CNT1 As Integer, CNT2 As Integer, CNT3 As Integer
        NData1 = ""
        PasswordAC = ""
        Loop1 = 1
        For CNT1 = 1 To Password.Length
            PasswordAC = PasswordAC & Asc(Mid(Password, CNT1, 1))
        Next

        For CNT1 = 1 To Len(Strg) Step 2
            CNT2 = Asc(Mid(PasswordAC, Loop1, 1))
            Loop1 = Loop1 + 1
            If Loop1 > Len(PasswordAC) Then Loop1 = 1
            SChar1 = Mid(Strg, CNT1, 2)
            ' Val parses the pair as hex; a lone last character in an odd-length string is parsed
            ' alone.
            CNT3 = Val("&H" & SChar1)
            CodeAsc = CNT2 Xor CNT3
            NData1 = NData1 & Chr(CodeAsc)
        Next

        Return NData1
    End Function
End Class
