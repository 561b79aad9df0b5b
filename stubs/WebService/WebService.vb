' Stand-in for the support-center web service that AppHome points at (not served here).
' It listens on http://localhost:8780/ (or the prefix given as the first argument) and answers:
'   cspg/getagent.php?mode=allagent  the agents in agents.txt, one "name#;#state#;#ip#;#port" a line
'   cspg/getagent.php, other modes   a plain status text
'   cspg/csinfo.php?mbn=..           a refusal: JSON whose notavailablereason names the number
' The licence check is never passed: every csinfo.php request is refused.
Imports System.IO
Imports System.Net
Imports System.Text

Module WebService

    Sub Main(args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://localhost:8780/")
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("Web service stand-in on " & prefix)
        Do
            Dim ctx = listener.GetContext()
            Dim body As String = Answer(ctx.Request.Url.AbsolutePath, ctx.Request.QueryString)
            Dim data = Encoding.UTF8.GetBytes(body)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Function Answer(urlPath As String, query As Specialized.NameValueCollection) As String
        Select Case urlPath
            Case "/cspg/getagent.php"
                If query("mode") <> "allagent" Then Return "Unknown mode: " & query("mode")
                Dim dataFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "agents.txt")
                Return String.Join(vbNewLine, File.ReadAllLines(dataFile).Where(Function(l) l.Contains("#;#")))
            Case "/cspg/csinfo.php"
                Return "{""companyname"":"""",""date"":""" & Date.Today.ToString("yyyy-MM-dd") &
                       """,""notavailablereason"":""Business number " & query("mbn").Replace("""", "") &
                       " has no service at this support center""}"
            Case Else
                Return "Not found: " & urlPath
        End Select
    End Function

End Module
