Imports System.ComponentModel
Imports System.IO
Imports JRemoteServer

Public Class frmChat

    Public AgentName, CusBiznumber, Subnumber, CusCompanyname, CusName, InitMsg As String
    Public RServer As JRemoteServer.JRemoteServer


    Private Sub frmChat_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = AgentName & " chat dialog"
    End Sub

    Private Sub frmChat_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim savechat As Boolean
        If RServer.IsStarted Then
            If DisconnectedByAgent = False Then
                If ConfirmYesNo("Typed message conversation with our agent will be lost next time you start the screen sharing. Do you want to continue", "Do you want to close this conversation") = vbNo Then
                    ' Cancelling keeps the session running and saves nothing.
                    e.Cancel = True
                    Exit Sub
                Else
                    savechat = False
                End If
            End If
            DisconnectedNormally = True
            If RServer.IsStarted Then

                RServer.SendMessage("disconnected by customer")
                ' The disconnect notice is sent before Stop, with a one-second pause in between.
                System.Threading.Thread.Sleep(1000)
                RServer.Stop()
            End If
            If frmRServer.IsSupportScreenRecord Then frmRServer.StopScreenRecord()
        End If
        Try
            Dim xhtml As String
            Dim collection = WebMsg.Document.GetElementsByTagName("div")
            ' The first div is kept only when there are at least two; otherwise the whole document
            ' is saved.
            If Not collection Is Nothing AndAlso collection.Count > 1 Then
                xhtml = collection(0).OuterHtml
            Else
                xhtml = WebMsg.DocumentText
            End If
            ' Any failure to read or write the file is swallowed, so closing goes on.
            File.WriteAllText(GetChatSavePath & "\chatfile_" & Now.ToString("MM_dd_yyyy_HH_mm_ss") & ".htm", xhtml)
        Catch ex As Exception

        End Try

        If DisconnectedByAgent = False Then
            If savechat = True Then
                DisconnectedNormally = True
                Application.Exit()
                Exit Sub
            End If
        End If

        RServer.FindForm().WindowState = FormWindowState.Minimized
    End Sub

    Private Sub frmChat_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        WebMsg.DocumentText = My.Resources.chatbody

        ' DocumentText loads asynchronously, so DoEvents lets the load proceed before the first
        ' UpdateChat.
        Application.DoEvents()
        UpdateChat(AgentName, "Hello! I'm " & AgentName & ", the agent who sent you the invitation link. Can I help you?")

        If Not IsNothingOrEmpty(InitMsg) Then
            RServer.SendMessage(InitMsg)
            UpdateChat(CusBiznumber, InitMsg)
        End If


    End Sub
    ''' <summary>
    ''' Splits str into chunks of at most length characters, in order; the last chunk holds the
    ''' rest. For example, 250 characters at 102 give 102, 102 and 46, and 204 give 102 and 102.
    ''' Returns Nothing for null or empty input. length must be above zero, or the loop never ends.
    ''' </summary>
    Private Function GetFixedLengthString(ByVal str As String, ByVal length As Integer) As List(Of String)
        If IsNothingOrEmpty(str) Then Return Nothing
        Dim liststr As New List(Of String)    ' used generic for string
        Dim counter As Integer
        Dim i As Integer

        If str.Length <= length Then
            liststr.Add(str)
        Else
            Do
                counter += 1
                Dim strRes = str.Substring(0, length)
                liststr.Add(strRes)
                str = str.Substring(length)
                i = str.Length
            Loop Until i <= length
            liststr.Add(str)
        End If
        Return liststr
    End Function

    Private Sub cmdSendMsg_Click(sender As Object, e As EventArgs) Handles cmdSendMsg.Click
        If txtMsg.Text.Trim.Length = 0 Then Exit Sub

        If RServer.IsRunning = True Then

            Dim sSend = txtMsg.Text
            Dim fixedstring = GetFixedLengthString(sSend, 102)

            For Each s In fixedstring
                RServer.SendMessage(s)
                Application.DoEvents()
                UpdateChat(CusBiznumber, s)
                If fixedstring.Count > 1 Then
                    System.Threading.Thread.Sleep(800)
                End If
            Next
            txtMsg.Text = ""
        Else
            Beep()
        End If
        txtMsg.Select()
    End Sub

    Private Sub txtMsg_KeyDown(sender As Object, e As KeyEventArgs) Handles txtMsg.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Plain Enter sends; Ctrl+Enter and Shift+Enter pass through to the box.
            If My.Computer.Keyboard.CtrlKeyDown = True Then Exit Sub      ' need to work CTRL+S for sending message
            If My.Computer.Keyboard.ShiftKeyDown = True Then Exit Sub          ' if shift is pressed - go to the next line
            e.SuppressKeyPress = True
            e.Handled = True
            cmdSendMsg_Click(cmdSendMsg, EventArgs.Empty)
        End If
    End Sub

    Private Sub PanelMsg_Paint(sender As Object, e As PaintEventArgs) Handles PanelMsg.Paint
    End Sub

    Private Sub WebMsg_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebMsg.DocumentCompleted
    End Sub

    Private Sub WebMsg_NewWindow(sender As Object, e As CancelEventArgs) Handles WebMsg.NewWindow
    End Sub

    Private Sub WebMsg_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebMsg.Navigating

        ' Any http or https link is cancelled in the control and handed to the shell's default
        ' browser; other schemes, such as the about: page that DocumentText loads, navigate
        ' normally. Launch failures are ignored.
        If e.Url.ToString.ToLower.StartsWith("http") Then
            e.Cancel = True
            Try
                Process.Start(e.Url.ToString)
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
