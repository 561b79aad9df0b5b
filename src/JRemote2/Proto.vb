' The framed JRemote2 protocol shared by JRemoteServer2 (customer side) and JRemoteViewer2 (agent
' side): a handshake magic, then frames of [u8 type][i32 length][body].
Imports System.Net.Sockets
Imports System.Text

Namespace JRemote2

    Public NotInheritable Class Proto
        Public Shared ReadOnly Magic As Byte() = Encoding.ASCII.GetBytes("JRM2")

        Public Shared Function IsMagic(b As Byte(), count As Integer) As Boolean
            If count <> Magic.Length Then Return False
            For i As Integer = 0 To Magic.Length - 1
                If b(i) <> Magic(i) Then Return False
            Next
            Return True
        End Function

        ' Reads up to count bytes, waiting at most timeoutMs; returns how many were read.
        Public Shared Function ReadWithin(s As Socket, buf As Byte(), count As Integer, timeoutMs As Integer) As Integer
            Dim old As Integer = s.ReceiveTimeout
            Dim got As Integer = 0
            s.ReceiveTimeout = timeoutMs
            Try
                While got < count
                    Dim n As Integer = s.Receive(buf, got, count - got, SocketFlags.None)
                    If n <= 0 Then Exit While
                    got += n
                End While
            Catch ex As SocketException
            End Try
            s.ReceiveTimeout = old
            Return got
        End Function

        Private Shared Function ReadExact(s As Socket, buf As Byte(), count As Integer) As Boolean
            Dim got As Integer = 0
            While got < count
                Dim n As Integer = s.Receive(buf, got, count - got, SocketFlags.None)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        ' Fills t and body with the next frame; False at the end of the stream or on a bad length.
        Public Shared Function ReadFrame(s As Socket, hdr As Byte(), ByRef t As Byte, ByRef body As Byte()) As Boolean
            If Not ReadExact(s, hdr, 5) Then Return False
            Dim len As Integer = BitConverter.ToInt32(hdr, 1)
            If len < 0 OrElse len > 64 * 1024 * 1024 Then Return False
            Dim b As Byte() = New Byte(len - 1) {}
            If len > 0 AndAlso Not ReadExact(s, b, len) Then Return False
            t = hdr(0)
            body = b
            Return True
        End Function

        Public Shared Sub SafeClose(s As Socket)
            If s Is Nothing Then Return
            Try
                s.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            Try
                s.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ' Sends frames on one socket; Send may be called from any thread.
    Public NotInheritable Class FrameWriter
        Implements IDisposable

        Private ReadOnly mSocket As Socket
        Private mClosed As Boolean

        Public Sub New(s As Socket)
            mSocket = s
        End Sub

        Public Function Send(type As Byte, body As Byte()) As Boolean
            Dim len As Integer = If(body Is Nothing, 0, body.Length)
            Dim buf As Byte() = New Byte(4 + len) {}
            buf(0) = type
            Array.Copy(BitConverter.GetBytes(len), 0, buf, 1, 4)
            If len > 0 Then Array.Copy(body, 0, buf, 5, len)
            SyncLock Me
                If mClosed Then Return False
                Try
                    mSocket.Send(buf)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Me
                mClosed = True
            End SyncLock
        End Sub
    End Class

    ' Frame types that the share window sends back to the sharing side.
    Public Enum Command As Byte
        SelectMonitor = 11
    End Enum

    Public Enum DrawTool
        Pen
        Circle
        Arrow
    End Enum

    Public Class SocketEventArgs
        Inherits EventArgs
        Public ReadOnly Property Socket As Socket
        Public Sub New(s As Socket)
            Socket = s
        End Sub
    End Class

    Public Class ServerInfo
        Public Property ConnectionInfo As Net.EndPoint
        Public Property CaptureBitmapSize As Size
    End Class

    Public Class ServerInfoEventArgs
        Inherits EventArgs
        Public ReadOnly Property Info As ServerInfo
        Public Sub New(info As ServerInfo)
            Me.Info = info
        End Sub
    End Class

End Namespace
