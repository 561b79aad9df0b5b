' Fetches the agent list from the server at AppHome and parses the reply into rows of fields.
' Every read of AgentList sends a new GET request and overwrites ServerState, so ServerState
' describes only the latest read.
Imports RestSharp
Imports System.Net

Partial Public Class AgentInfo

    ''' <summary>
    ''' Set by the last AgentList read: empty after a successful parse, otherwise the server's reply
    ''' text or a fixed connection-failure message.
    ''' </summary>
    Private mServerState As String = ""

    Public ReadOnly Property ServerState() As String
        Get
            Return mServerState
        End Get
    End Property

    Public ReadOnly Property AgentList() As Dictionary(Of Integer, String())
        Get
            Dim tmpClient As New RestClient(AppHome)
            Dim tmpReq As New RestRequest("cspg/getagent.php")
            ' The timeout is in milliseconds, so a stalled server ends in one of the failure
            ' branches after five seconds.
            tmpReq.Timeout = 5000

            tmpReq.AddParameter("mode", "allagent")

            Dim tmpStr As String
            Dim tmpArr As String()
            Dim rtnDic As New Dictionary(Of Integer, String())

            Try
                Dim tmpRes = tmpClient.[Get](tmpReq)

                If tmpRes.StatusCode = HttpStatusCode.OK Then
                    ' Only a body containing the "#;#" separator is parsed as data. Any other body
                    ' is kept as the server's message, and the getter falls through to return
                    ' Nothing.
                    tmpStr = tmpRes.Content : If tmpStr.Contains("#;#") Then
                        Dim tmpArr2 = tmpStr.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
                        For i As Integer = 0 To tmpArr2.Length - 1
                            ' Keys are zero-based line indexes after blank lines are dropped. For
                            ' example, "a#;#b" CRLF "c#;#d" gives 0 → [a,b] and 1 → [c,d]. None
                            ' keeps empty fields in place.
                            tmpArr = tmpArr2(i).Split(New String() {"#;#"}, StringSplitOptions.None)
                            rtnDic.Add(i, tmpArr)
                        Next

                        mServerState = ""
                        Return rtnDic
                    Else
                        mServerState = tmpStr
                    End If
                Else
                    mServerState = "상담 서버 접속에 실패하였습니다. 잠시 후 다시 시도해 보십시오." & vbNewLine & "불편을 드려 죄송합니다."
                    Return Nothing
                End If
            Catch ex As Exception
                mServerState = "상담 서버 접속에 실패하였습니다. 잠시 후 다시 시도해 보십시오." & vbNewLine & "불편을 드려 죄송합니다."
                ' On an exception, a modal box shows the exception text, and the getter blocks
                ' until the box is closed.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)

                Return Nothing
            End Try

            Return Nothing
        End Get
    End Property

End Class
