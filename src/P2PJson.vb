' A small hand-written JSON reader and writer. Parse moves a cursor, passed ByRef, through
' ParseValue, ParseString and SkipWs, and produces Dictionary, List(Of Object), String, Double,
' Boolean or Nothing. Any exception raised along the way makes Parse return Nothing. Obj writes an
' object from alternating key/value arguments through AppendVal and Quote. Str, Int, Bool and
' StrList read typed values from a parsed dictionary, falling back when a key is missing or holds
' another type.
Imports System.Globalization
Imports System.Text

''' <summary>최소 JSON(객체/배열/문자열/숫자/불리언) 직렬화·파싱 — 소량 통신 메시지용.</summary>
Friend NotInheritable Class P2PJson

    Private Sub New()
    End Sub

    ''' <summary>JSON 객체 문자열 → Dictionary. 실패 시 Nothing.</summary>
    Public Shared Function Parse(ByVal s As String) As Dictionary(Of String, Object)
        Try
            Dim i = 0
            ' Returns Nothing when the top-level value is not an object, for example [1,2]. Text
            ' after the closing brace is not examined.
            Return TryCast(ParseValue(s, i), Dictionary(Of String, Object))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Sub SkipWs(ByVal s As String, ByRef i As Integer)
        While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' On entry i may point at whitespace. On return it points just past the value parsed.
    ''' </summary>
    Private Shared Function ParseValue(ByVal s As String, ByRef i As Integer) As Object
        SkipWs(s, i)
        If i >= s.Length Then Throw New FormatException()
        Select Case s(i)
            Case "{"c
                ' Ordinal keys make lookups case-sensitive, and a repeated key keeps its last
                ' value.
                Dim d As New Dictionary(Of String, Object)(StringComparer.Ordinal)
                i += 1 : SkipWs(s, i)
                ' An immediately closing brace returns the empty object. A trailing comma before }
                ' throws, because ParseString expects a quote.
                If i < s.Length AndAlso s(i) = "}"c Then i += 1 : Return d
                Do
                    SkipWs(s, i)
                    Dim key = ParseString(s, i) : SkipWs(s, i)
                    If i >= s.Length OrElse s(i) <> ":"c Then Throw New FormatException()
                    i += 1 : d(key) = ParseValue(s, i) : SkipWs(s, i)
                    If i >= s.Length Then Throw New FormatException()
                    If s(i) = ","c Then i += 1 : Continue Do
                    If s(i) = "}"c Then i += 1 : Return d
                    Throw New FormatException()
                Loop
            Case "["c
                Dim l As New List(Of Object)()
                i += 1 : SkipWs(s, i)
                If i < s.Length AndAlso s(i) = "]"c Then i += 1 : Return l
                Do
                    l.Add(ParseValue(s, i)) : SkipWs(s, i)
                    If i >= s.Length Then Throw New FormatException()
                    If s(i) = ","c Then i += 1 : Continue Do
                    If s(i) = "]"c Then i += 1 : Return l
                    Throw New FormatException()
                Loop
            Case """"c
                Return ParseString(s, i)
            Case Else
                If String.CompareOrdinal(s, i, "true", 0, 4) = 0 Then i += 4 : Return True
                If String.CompareOrdinal(s, i, "false", 0, 5) = 0 Then i += 5 : Return False
                If String.CompareOrdinal(s, i, "null", 0, 4) = 0 Then i += 4 : Return Nothing
                ' A number is the longest run of sign, dot, exponent and digit characters, and
                ' Double.Parse then decides whether it is valid. 12.5e1 gives 125.0, while the run
                ' 1-2 throws, so Parse returns Nothing. Every number comes back as Double.
                Dim st = i
                While i < s.Length AndAlso "+-.eE0123456789".IndexOf(s(i)) >= 0
                    i += 1
                End While
                If i = st Then Throw New FormatException()
                Return Double.Parse(s.Substring(st, i - st), NumberStyles.Float, CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Shared Function ParseString(ByVal s As String, ByRef i As Integer) As String
        If i >= s.Length OrElse s(i) <> """"c Then Throw New FormatException()
        i += 1
        Dim b As New StringBuilder()
        ' The cursor ends just past the closing quote. A missing closing quote throws.
        While True
            If i >= s.Length Then Throw New FormatException()
            Dim c = s(i) : i += 1
            If c = """"c Then Exit While
            If c = "\"c Then
                If i >= s.Length Then Throw New FormatException()
                Dim e = s(i) : i += 1
                Select Case e
                    Case "n"c : b.Append(vbLf)
                    Case "r"c : b.Append(vbCr)
                    Case "t"c : b.Append(vbTab)
                    Case "b"c : b.Append(ChrW(8))
                    Case "f"c : b.Append(ChrW(12))
                    Case "u"c
                        If i + 4 > s.Length Then Throw New FormatException()
                        b.Append(ChrW(Integer.Parse(s.Substring(i, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture)))
                        i += 4
                    Case Else : b.Append(e)
                End Select
            Else
                b.Append(c)
            End If
        End While
        Return b.ToString()
    End Function

    ''' <summary>키/값 쌍들로 JSON 객체(소), 값: string / long·int / IEnumerable(Of String) / bool 지원.</summary>
    Public Shared Function Obj(ByVal kv() As Object) As String
        Dim sb As New StringBuilder("{")
        ' Keys sit at even indexes and values at the following odd index. An unpaired trailing
        ' element is not written, and an empty array gives {}.
        For i As Integer = 0 To kv.Length - 2 Step 2
            If i > 0 Then sb.Append(","c)
            Quote(sb, CStr(kv(i)))
            sb.Append(":"c)
            AppendVal(sb, kv(i + 1))
        Next
        Return sb.Append("}"c).ToString()
    End Function

    ''' <summary>
    ''' Integer and Long become bare numbers. Double and any other type reach the last branch and
    ''' are written as quoted ToString text.
    ''' </summary>
    Private Shared Sub AppendVal(ByVal sb As StringBuilder, ByVal v As Object)
        If v Is Nothing Then
            sb.Append("null")
        ElseIf TypeOf v Is String Then
            Quote(sb, CStr(v))
        ElseIf TypeOf v Is Boolean Then
            sb.Append(If(CBool(v), "true", "false"))
        ElseIf TypeOf v Is Integer OrElse TypeOf v Is Long Then
            sb.Append(System.Convert.ToInt64(v).ToString(CultureInfo.InvariantCulture))
        ElseIf TypeOf v Is IEnumerable(Of String) Then
            sb.Append("["c)
            Dim first = True
            For Each x In DirectCast(v, IEnumerable(Of String))
                If Not first Then sb.Append(","c)
                first = False
                Quote(sb, x)
            Next
            sb.Append("]"c)
        Else
            Quote(sb, v.ToString())
        End If
    End Sub

    Private Shared Sub Quote(ByVal sb As StringBuilder, ByVal s As String)
        sb.Append(""""c)
        For Each c As Char In If(s, "")
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case ControlChars.Lf : sb.Append("\n")
                Case ControlChars.Cr : sb.Append("\r")
                Case ControlChars.Tab : sb.Append("\t")
                Case Else
                    If c < " "c Then sb.Append("\u").Append(AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        sb.Append(""""c)
    End Sub

    ''' <summary>문자열 값(숫자는 invariant 문자열로 복원).</summary>
    Public Shared Function Str(ByVal d As Dictionary(Of String, Object), ByVal key As String) As String
        Dim v As Object = Nothing
        If d IsNot Nothing AndAlso d.TryGetValue(key, v) AndAlso v IsNot Nothing Then
            ' Parsed numbers are Double, so they are returned in invariant form: 7443 as 7443 and
            ' 0.5 as 0.5. Booleans come back as True or False.
            If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
            Return v.ToString()
        End If
        Return ""
    End Function

    ''' <summary>값이 Integer 범위 안의 숫자이면 그 값(소수부 버림), 아니면 def.</summary>
    Public Shared Function Int(ByVal d As Dictionary(Of String, Object), ByVal key As String, ByVal def As Integer) As Integer
        Dim v As Object = Nothing
        If d IsNot Nothing AndAlso d.TryGetValue(key, v) AndAlso TypeOf v Is Double Then
            Dim dv = CDbl(v)
            ' Fix truncates toward zero, so 3.9 gives 3 and -2.7 gives -2. Values out of range, or
            ' values that are not numbers, give def.
            If dv >= Integer.MinValue AndAlso dv <= Integer.MaxValue Then Return CInt(Fix(dv))
        End If
        Return def
    End Function

    ''' <summary>불리언 값(없으면 false).</summary>
    Public Shared Function Bool(ByVal d As Dictionary(Of String, Object), ByVal key As String) As Boolean
        Dim v As Object = Nothing
        Return d IsNot Nothing AndAlso d.TryGetValue(key, v) AndAlso TypeOf v Is Boolean AndAlso CBool(v)
    End Function

    ''' <summary>문자열 배열 값.</summary>
    Public Shared Function StrList(ByVal d As Dictionary(Of String, Object), ByVal key As String) As List(Of String)
        Dim r As New List(Of String)()
        Dim v As Object = Nothing
        ' Non-string elements are skipped, so ["a",1,"b"] yields a and b. A missing or non-array
        ' value yields an empty list.
        If d IsNot Nothing AndAlso d.TryGetValue(key, v) AndAlso TypeOf v Is List(Of Object) Then
            For Each x In DirectCast(v, List(Of Object))
                If TypeOf x Is String Then r.Add(CStr(x))
            Next
        End If
        Return r
    End Function

End Class
