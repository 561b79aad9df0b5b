' The customer side of a remote-support session as a Windows Forms control. Start connects out to
' the agent's JRemoteViewer2 at ip:port on a background thread, retrying until Stop, sends the
' handshake magic and, once it is echoed, runs the framed session that JRemoteViewer2.RunSession
' reads: server info (1), monitors (5), capabilities (6), screen tiles (2, one in flight until
' acknowledged by 129) and chat (3 out, 132 in). The agent's input (130/131) goes to RemoteInput,
' marks (141/142) to a DrawOverlay, and the agent's screen share (136/137, 138–140) to a
' ShareViewForm. Events are raised on the UI thread.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace JRemote2

<ToolboxItem(True)>
Public Class JRemoteServer2
    Inherits UserControl

    Public Event Connected(ByVal aSender As Object, ByVal aSocketEventArgs As SocketEventArgs)
    Public Event Disconnected As EventHandler
    Public Event Closed As EventHandler
    Public Event ReceiveChatMessage(ByVal aSender As Object, ByVal aMessage As String)

    Public Property CaptureSize As Size = New Size(1024, 768)
    Public Property CaptureStartPoint As Point
    Public Property FileTransPort As String = ""
    Public Property IsReverseConnection As Boolean
    Public Property SavePath As String
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsControl As Boolean = True

    Private mPort As Integer
    Private mLmid As String = ""
    Private mIp As IPAddress = IPAddress.Loopback
    Private mSocket As Socket
    Private mWriter As FrameWriter
    Private mStarted As Boolean
    Private mRunning As Boolean
    Private mTcp As Boolean
    Private mGen As Integer
    Private mAcked As Integer
    Private mSharp As Boolean
    Private mSelected As Integer = -1
    Private mRect As Rectangle
    Private ReadOnly mWake As New AutoResetEvent(False)
    Private mOverlay As DrawOverlay
    Private mShareForm As ShareViewForm
    Private mSurface As ShareSurface

    Public Sub Initialize(ByVal aPort As Integer, ByVal aLmid As String, ByVal aIsControl As Boolean, ByVal aIsReverseConnection As Boolean, ByVal aIp As IPAddress, ByVal aStartPoint As Point, ByVal aSize As Size)
        mPort = aPort
        mLmid = If(aLmid, "")
        IsControl = aIsControl
        IsReverseConnection = aIsReverseConnection
        mIp = aIp
        CaptureStartPoint = aStartPoint
        CaptureSize = aSize
    End Sub

    <Browsable(False)>
    Public ReadOnly Property IsStarted As Boolean
        Get
            Return mStarted
        End Get
    End Property

    ' True once the agent's viewer answered the handshake, until the session ends.
    <Browsable(False)>
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return mRunning
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsTcpConnected As Boolean
        Get
            Return mTcp
        End Get
    End Property

    ' Starts (or, when already started, restarts with the current capture area) the session.
    Public Sub Start()
        If mStarted Then StopCore()
        mStarted = True
        Dim gen = Interlocked.Increment(mGen)
        Dim t As New Thread(Sub() Run(gen)) With {.IsBackground = True, .Name = "JRemote2-Server"}
        t.Start()
    End Sub

    Public Sub [Stop]()
        StopCore()
        RaiseUi(Sub() RaiseEvent Closed(Me, EventArgs.Empty))
    End Sub

    Private Sub StopCore()
        mStarted = False
        Interlocked.Increment(mGen)
        Proto.SafeClose(mSocket)
        mWake.Set()
    End Sub

    Public Sub SendMessage(ByVal aMessage As String)
        Dim w = mWriter
        If w IsNot Nothing Then w.Send(3, Encoding.UTF8.GetBytes(If(aMessage, "")))
    End Sub

    Private Sub Run(gen As Integer)
        While gen = mGen
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.NoDelay = True}
            Try
                s.Connect(New IPEndPoint(mIp, mPort))
                mSocket = s
                If gen <> mGen Then Exit Try
                mTcp = True
                s.Send(Proto.Magic)
                Dim hello = New Byte(Proto.Magic.Length - 1) {}
                If Proto.IsMagic(hello, Proto.ReadWithin(s, hello, hello.Length, 5000)) Then
                    RunSession(s, gen)
                    If gen = mGen Then
                        ' The agent's side ended the session.
                        mStarted = False
                        Interlocked.Increment(mGen)
                        RaiseUi(Sub()
                                    RaiseEvent Disconnected(Me, EventArgs.Empty)
                                    RaiseEvent Closed(Me, EventArgs.Empty)
                                End Sub)
                    End If
                End If
            Catch ex As Exception
            Finally
                mTcp = False
                Proto.SafeClose(s)
            End Try
            If gen = mGen Then Thread.Sleep(500)
        End While
    End Sub

    Private Sub RunSession(s As Socket, gen As Integer)
        Dim w As New FrameWriter(s)
        mWriter = w
        s.ReceiveTimeout = 20000
        mAcked = 0
        mSelected = -1
        mRect = New Rectangle(CaptureStartPoint, CaptureSize)
        Dim sender As New Thread(Sub() SendScreen(w, gen)) With {.IsBackground = True, .Name = "JRemote2-Screen"}
        mRunning = True
        Dim sea As New SocketEventArgs(s)
        RaiseUi(Sub() RaiseEvent Connected(Me, sea))
        w.Send(6, BitConverter.GetBytes(3))
        sender.Start()
        Dim hb As New Timer(Sub(o) w.Send(133, Nothing), Nothing, 5000, 5000)
        Dim hdr = New Byte(4) {}
        Dim t As Byte
        Dim body As Byte() = Nothing
        Try
            While gen = mGen AndAlso Proto.ReadFrame(s, hdr, t, body)
                Select Case t
                    Case 129
                        If body.Length >= 4 Then mAcked = BitConverter.ToInt32(body, 0) : mWake.Set()
                    Case 130
                        If IsControl Then Dim o = mRect.Location : RaiseUi(Sub() RemoteInput.ApplyMouse(body, o))
                    Case 131
                        If IsControl Then Dim k = body : RaiseUi(Sub() RemoteInput.ApplyKey(k))
                    Case 132
                        Dim msg = Encoding.UTF8.GetString(body)
                        RaiseUi(Sub() RaiseEvent ReceiveChatMessage(Me, msg))
                    Case 134
                        mSharp = True : mWake.Set()
                    Case 135
                        If body.Length >= 4 Then mSelected = BitConverter.ToInt32(body, 0) : mWake.Set()
                    Case 141
                        Dim shape = DrawShape.Unpack(body)
                        If mOverlay Is Nothing Then mOverlay = New DrawOverlay()
                        mOverlay.Add(shape, mRect)
                    Case 142
                        If mOverlay IsNot Nothing Then mOverlay.Clear()
                    Case 136
                        Dim control = body.Length > 0 AndAlso body(0) <> 0
                        RaiseUi(Sub() OpenShare(w, control))
                    Case 137
                        RaiseUi(Sub() CloseShare())
                    Case 138, 139, 140
                        OnShareFrame(t, body, w)
                End Select
            End While
        Catch ex As Exception
        Finally
            hb.Dispose()
            mRunning = False
            mWriter = Nothing
            w.Dispose()
            mWake.Set()
            If mOverlay IsNot Nothing Then mOverlay.Close() : mOverlay = Nothing
            RaiseUi(Sub() CloseShare())
        End Try
    End Sub

    ' Sends server info and monitors for the capture area, then tiles while the session lasts;
    ' a monitor switch (135) changes the area and starts over.
    Private Sub SendScreen(w As FrameWriter, gen As Integer)
        Dim seq = 0
        Try
            While gen = mGen AndAlso mWriter Is w
                Dim monitors = MonitorList.GetMonitors()
                Dim sel = mSelected
                If sel >= 0 AndAlso sel < monitors.Count Then mRect = monitors(sel).Bounds
                Dim r = mRect
                Dim info = New Byte(7) {}
                Array.Copy(BitConverter.GetBytes(r.Width), 0, info, 0, 4)
                Array.Copy(BitConverter.GetBytes(r.Height), 0, info, 4, 4)
                w.Send(1, info)
                w.Send(5, MonitorInfo.Pack(monitors, If(sel < monitors.Count, sel, -1)))
                Using g As New ScreenGrabber(r)
                    Dim enc As New TileEncoder(g, 64)
                    Try
                        Dim full = True
                        While gen = mGen AndAlso mWriter Is w AndAlso sel = mSelected
                            If mSharp Then mSharp = False : enc.MarkAllForRefine()
                            If g.Grab() Then
                                Dim data = enc.BuildFrame(seq + 1, full, 70, True, 500, 40000, Environment.TickCount)
                                full = False
                                If data IsNot Nothing Then
                                    seq += 1
                                    If Not w.Send(2, data) Then Exit Try
                                    Dim sw = Stopwatch.StartNew()
                                    While gen = mGen AndAlso mWriter Is w AndAlso mAcked < seq AndAlso sw.ElapsedMilliseconds < 10000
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
    End Sub

    Private Sub OpenShare(w As FrameWriter, control As Boolean)
        If mShareForm IsNot Nothing AndAlso Not mShareForm.IsDisposed Then
            mShareForm.SetMode(control)
            Return
        End If
        mSurface = New ShareSurface()
        mShareForm = New ShareViewForm(mSurface, Sub(t, b) w.Send(t, b), control)
        mShareForm.UserClosed = Sub() w.Send(10, Nothing)
        mShareForm.Show()
    End Sub

    Private Sub CloseShare()
        If mShareForm IsNot Nothing AndAlso Not mShareForm.IsDisposed Then mShareForm.CloseByCode()
        mShareForm = Nothing
        If mSurface IsNot Nothing Then mSurface.Dispose() : mSurface = Nothing
    End Sub

    ' The agent's share: 138 size (i32 w, i32 h), 139 tiles acknowledged by 7, 140 monitors.
    Private Sub OnShareFrame(t As Byte, body As Byte(), w As FrameWriter)
        Dim sf = mSurface
        If sf Is Nothing Then Return
        Select Case t
            Case 138
                If body.Length >= 8 Then sf.SetSize(BitConverter.ToInt32(body, 0), BitConverter.ToInt32(body, 4))
            Case 139
                sf.ApplyTiles(body)
                If body.Length >= 4 Then w.Send(7, BitConverter.GetBytes(BitConverter.ToInt32(body, 0)))
            Case 140
                Dim sel As Integer
                Dim list As List(Of MonitorInfo) = Nothing
                If MonitorInfo.Unpack(body, sel, list) Then sf.SetMonitors(list, sel)
        End Select
    End Sub

    Private Sub RaiseUi(ByVal a As Action)
        Try
            If IsHandleCreated AndAlso Not IsDisposed Then
                BeginInvoke(a)
            Else
                a()
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace
