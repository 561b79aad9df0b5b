' The agent picker that CoWatchViewerState opens: lists the agents that loadAgents gives and, for
' co-watching, whether the chosen one views, controls, or is dropped (agents already watching are
' marked). In pull mode only the agent is chosen. CheckBeforeChoose may refuse with a message.
Public Class CoWatchPicker
    Inherits Form

    Public CheckBeforeChoose As Func(Of String)
    Public ChosenAgent As CoWatchAgent
    Public ChosenAction As String = ""

    Private ReadOnly Actions As String() = {"view", "control", "remove"}

    Public Sub New(loadAgents As Func(Of List(Of CoWatchAgent)), pullMode As Boolean)
        Me.New(loadAgents, Nothing, pullMode)
    End Sub

    Public Sub New(loadAgents As Func(Of List(Of CoWatchAgent)), watchers As Dictionary(Of String, String), pullMode As Boolean)
        SmallDialog.SetUp(Me, If(pullMode, "제어권 가져오기", "함께보기"), New Size(300, 250))
        Dim agents As List(Of CoWatchAgent) = If(loadAgents(), New List(Of CoWatchAgent))
        Dim lstAgents As New ListBox() With {.Location = New Point(12, 12), .Size = New Size(276, 160)}
        For Each a In agents
            lstAgents.Items.Add(a.Name & If(watchers IsNot Nothing AndAlso watchers.ContainsKey(a.Name), " (함께 보는 중)", ""))
        Next
        Dim cboAction As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(12, 180), .Size = New Size(276, 22), .Visible = Not pullMode}
        cboAction.Items.AddRange({CoWatchProto.ModeText("view"), CoWatchProto.ModeText("control"), "빼기"})
        cboAction.SelectedIndex = 0
        AddHandler lstAgents.SelectedIndexChanged, Sub()
                                                       If watchers IsNot Nothing AndAlso lstAgents.SelectedIndex >= 0 AndAlso watchers.ContainsKey(agents(lstAgents.SelectedIndex).Name) Then cboAction.SelectedIndex = 2
                                                   End Sub
        Dim ok As New Button() With {.Text = "확인", .Location = New Point(122, 212), .Size = New Size(80, 28)}
        Dim cancel As New Button() With {.Text = "취소", .DialogResult = DialogResult.Cancel, .Location = New Point(208, 212), .Size = New Size(80, 28)}
        AddHandler ok.Click, Sub()
                                 If lstAgents.SelectedIndex < 0 Then Return
                                 Dim refusal As String = If(CheckBeforeChoose Is Nothing, "", CheckBeforeChoose())
                                 If Not String.IsNullOrEmpty(refusal) Then
                                     MsgBox(refusal, MsgBoxStyle.Information)
                                     Return
                                 End If
                                 ChosenAgent = agents(lstAgents.SelectedIndex)
                                 ChosenAction = If(pullMode, "", Actions(cboAction.SelectedIndex))
                                 DialogResult = DialogResult.OK
                             End Sub
        Controls.AddRange(New Control() {lstAgents, cboAction, ok, cancel})
        AcceptButton = ok
        CancelButton = cancel
    End Sub
End Class
