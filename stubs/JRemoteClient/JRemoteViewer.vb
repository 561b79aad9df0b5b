' Stand-in for JRemoteClient.JRemoteViewer, the older viewer of a previous version that
' JRemoteViewer2 hands a non-framed (legacy) connection to. That code cannot be had; this plain
' control listens on the given port and takes the legacy stream in without decoding it, so the
' framed viewer's fallback path runs. It raises none of its events.
Imports System.Net
Imports System.Net.Sockets

Namespace JRemoteClient

    Public Class ServerInfoEventArgs
        Inherits EventArgs
        Public Property ServerInfo As JRemote2.ServerInfo
    End Class

    Public Class JRemoteViewer
        Inherits Control

        Public Event ReceiveChatMessage(ByVal aSender As Object, ByVal aMessage As String)
        Public Event ReceivServerInfo As EventHandler(Of ServerInfoEventArgs)
        Public Event ThrowErrorsBack(ByVal sMsg As String)

        Public Property IsControl As Boolean
        Private mHost As String = "127.0.0.1"
        Private mPort As Integer
        Private mListener As TcpListener

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return mListener IsNot Nothing
            End Get
        End Property

        Public Sub Initialize(ByVal aIsControl As Boolean, ByVal aIsDomain As Boolean, ByVal aHost As String, ByVal aPort As Integer, ByVal aFileTransPort As Integer, ByVal aIsReverseConnection As Boolean, ByVal aSavePath As String)
            IsControl = aIsControl
            mHost = aHost
            mPort = aPort
        End Sub

        Public Sub Connect()
            mListener = New TcpListener(IPAddress.Parse(mHost), mPort)
            mListener.Start()
            Dim l = mListener
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  While True
                                                      Using s = l.AcceptSocket()
                                                          Dim buf(65535) As Byte
                                                          While s.Receive(buf) > 0
                                                          End While
                                                      End Using
                                                  End While
                                              Catch ex As Exception
                                              End Try
                                          End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public Sub Clear()
            Invalidate()
        End Sub

        Public Sub SendMessage(ByVal aMessage As String)
        End Sub
    End Class

End Namespace
