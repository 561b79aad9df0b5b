' The agent's own screen shared to the customer inside a JRemote2 session (JRemoteViewer2's
' StartShare). A thread grabs the chosen monitor (or all of them), encodes it with TileEncoder and
' sends 138 (size), 140 (monitors) and 139 (tiles, acknowledged by 7); 8/9 from the share window
' are applied here while IsControl is set, 11 switches the monitor. RemoteInput applies the
' mouse and key frames of both sides to this desktop as far as managed WinForms can.
Imports System.Threading

Namespace JRemote2

    Friend NotInheritable Class ScreenSharer
        Public Event Ended As EventHandler
        Public Property IsControl As Boolean

        Private ReadOnly mW As FrameWriter
        Private ReadOnly mMonitors As List(Of MonitorInfo)
        Private ReadOnly mWake As New AutoResetEvent(False)
        Private mSelected As Integer
        Private mOrigin As Point
        Private mRunning As Boolean
        Private mRestart As Boolean
        Private mAcked As Integer

        Public Sub New(w As FrameWriter, deviceName As String, control As Boolean)
            mW = w
            IsControl = control
            mMonitors = MonitorList.GetMonitors()
            mSelected = mMonitors.FindIndex(Function(m) String.Equals(m.DeviceName, deviceName, StringComparison.OrdinalIgnoreCase))
        End Sub

        Public Sub Start()
            mRunning = True
            Dim t As New Thread(AddressOf Run) With {.IsBackground = True, .Name = "JRemote2-Share"}
            t.Start()
        End Sub

        Public Sub [Stop]()
            mRunning = False
            mWake.Set()
        End Sub

        Public Sub OnAck(seq As Integer)
            mAcked = seq
            mWake.Set()
        End Sub

        Public Sub OnMouse(p As Byte())
            If IsControl Then RemoteInput.ApplyMouse(p, mOrigin)
        End Sub

        Public Sub OnKey(p As Byte())
            If IsControl Then RemoteInput.ApplyKey(p)
        End Sub

        Public Sub SelectMonitor(index As Integer)
            mSelected = If(index >= 0 AndAlso index < mMonitors.Count, index, -1)
            mRestart = True
            mWake.Set()
        End Sub

        Private Sub Run()
            Dim seq = 0
            Try
                While mRunning
                    mRestart = False
                    Dim sel = mSelected
                    Dim b = If(sel < 0, MonitorInfo.UnionOf(mMonitors), mMonitors(sel).Bounds)
                    mOrigin = b.Location
                    Using g As New ScreenGrabber(b)
                        Dim enc As New TileEncoder(g, 64)
                        Try
                            Dim size = New Byte(7) {}
                            Array.Copy(BitConverter.GetBytes(b.Width), 0, size, 0, 4)
                            Array.Copy(BitConverter.GetBytes(b.Height), 0, size, 4, 4)
                            If Not mW.Send(138, size) OrElse Not mW.Send(140, MonitorInfo.Pack(mMonitors, sel)) Then Exit While
                            Dim full = True
                            While mRunning AndAlso Not mRestart
                                If g.Grab() Then
                                    seq += 1
                                    Dim data = enc.BuildFrame(seq, full, 70, True, 500, 40000, Environment.TickCount)
                                    full = False
                                    If data IsNot Nothing Then
                                        If Not mW.Send(139, data) Then Exit While
                                        Dim sw = Stopwatch.StartNew()
                                        While mRunning AndAlso mAcked < seq AndAlso sw.ElapsedMilliseconds < 5000
                                            mWake.WaitOne(100)
                                        End While
                                    End If
                                End If
                                mWake.WaitOne(100)
                            End While
                        Finally
                            enc.Dispose()
                        End Try
                    End Using
                End While
            Catch ex As Exception
            End Try
            ' Ended only when the share stopped on its own (send failure or capture error).
            If mRunning Then
                mRunning = False
                RaiseEvent Ended(Me, EventArgs.Empty)
            End If
        End Sub
    End Class

    Friend NotInheritable Class RemoteInput
        ' [u8 action][i32 x][i32 y][i32 wheel], x/y relative to origin. The pointer is moved;
        ' button and wheel injection needs the platform's input API and is not done here.
        Public Shared Sub ApplyMouse(p As Byte(), origin As Point)
            If p Is Nothing OrElse p.Length < 13 Then Return
            Try
                Cursor.Position = New Point(origin.X + BitConverter.ToInt32(p, 1), origin.Y + BitConverter.ToInt32(p, 5))
            Catch ex As Exception
            End Try
        End Sub

        ' [u16 vk][u16 scan][u8 flags: 1 up, 2 extended]; key-downs go to the focused window.
        Public Shared Sub ApplyKey(p As Byte())
            If p Is Nothing OrElse p.Length < 5 OrElse (p(4) And 1) <> 0 Then Return
            Dim k = CType(BitConverter.ToUInt16(p, 0), Keys)
            Dim s As String = Nothing
            Select Case k
                Case Keys.A To Keys.Z : s = Char.ToLowerInvariant(ChrW(k))
                Case Keys.D0 To Keys.D9 : s = ChrW(k)
                Case Keys.Space : s = " "
                Case Keys.Enter : s = "{ENTER}"
                Case Keys.Back : s = "{BACKSPACE}"
                Case Keys.Tab : s = "{TAB}"
            End Select
            If s Is Nothing Then Return
            Try
                SendKeys.SendWait(s)
            Catch ex As Exception
            End Try
        End Sub
    End Class

End Namespace
