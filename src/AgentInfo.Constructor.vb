' Partial class piece giving AgentInfo a public parameterless constructor that does nothing.
Partial Public Class AgentInfo

    Public Sub New()
    End Sub

End Class
