Imports RestSharp

Public Class AgentInfo

    Private mServerState As String = ""
    Public ReadOnly Property ServerState As String
        Get
            Return mServerState
        End Get
    End Property

    ''' <summary>
    ''' Each read sends a new request. Rows are keyed by line index and split on "|". Nothing means
    ''' failure, and the reason is left in ServerState.
    ''' </summary>
    Public ReadOnly Property AgentList As Dictionary(Of Integer, String())
        Get
            Dim client As RestClient = New RestClient(AppHome)
            Dim request As New RestRequest("AgentList.aspx", Method.Get)
            request.Timeout = TimeSpan.FromMilliseconds(2000) ' Customize the timeout here
            request.AddParameter("Health", True)
            Dim res As String = ""

            Dim responseList As New Dictionary(Of Integer, String())
            Try
                Dim response1 As RestResponse = client.Get(request)
                If response1.StatusCode = System.Net.HttpStatusCode.OK Then
                    res = response1.Content
                    ' A reply without "|" is kept as a status message rather than read as agent
                    ' rows.
                    If res.Contains("|") = True Then
                        '...return the agent info as an array
                        Dim itms() As String = res.Split(New String() {vbCrLf}, StringSplitOptions.None)
                        ' A trailing CRLF yields a final entry holding one empty field.
                        For x = 0 To itms.Length - 1
                            Dim t() As String = itms(x).Split(New String() {"|"}, StringSplitOptions.None)
                            responseList.Add(x, t)
                        Next
                        mServerState = ""
                        Return responseList
                    Else
                        mServerState = res
                    End If
                Else
                    mServerState = "Offline"
                    Return Nothing
                End If
            Catch ex As Exception
                mServerState = "Offline"
                ' Reading this property can block on a message box.
                MsgBox(ex.Message)
            End Try
            Return Nothing
        End Get
    End Property

    Public Sub New()
    End Sub

End Class
