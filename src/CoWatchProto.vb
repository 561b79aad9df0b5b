' Co-watch messages ride the chat line as "coWatch:" followed by fields joined with "/", each
' field escaped so names and text may hold any character. CoWatchAgent is one agent that can be
' added as a guest.
Public NotInheritable Class CoWatchProto
    Private Const Prefix As String = "coWatch:"

    Public Shared Function Build(ParamArray parts As String()) As String
        Return Prefix & String.Join("/", parts.Select(Function(p) Uri.EscapeDataString(If(p, ""))))
    End Function

    ' The fields of a co-watch message, or Nothing when the message is not one.
    Public Shared Function Parse(message As String) As String()
        If Not IsCoWatch(message) Then Return Nothing
        Dim body = message.Substring(Prefix.Length)
        If body = "" Then Return New String() {}
        Return body.Split("/"c).Select(Function(p) Uri.UnescapeDataString(p)).ToArray()
    End Function

    Public Shared Function IsCoWatch(message As String) As Boolean
        Return message IsNot Nothing AndAlso message.StartsWith(Prefix, StringComparison.Ordinal)
    End Function

    Public Shared Function EncodeText(text As String) As String
        Return Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(If(text, "")))
    End Function

    Public Shared Function DecodeText(b64 As String) As String
        Try
            Return System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(b64))
        Catch ex As FormatException
            Return ""
        End Try
    End Function

    Public Shared Function ModeText(mode As String) As String
        Return If(mode = "control", "제어", "보기")
    End Function
End Class

Public Class CoWatchAgent
    Public Property Name As String = ""
    ' "sb" for a standby agent reached through its local address, else a regular agent.
    Public Property Kind As String = ""
    Public Property Ip As String = ""
    Public Property Port As Integer
    Public Property LocalIp As String = ""
End Class
