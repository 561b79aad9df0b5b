' Hosts the helper side of a remote-support session as a Windows Forms control. Connect opens a
' TCP listener, and a background thread accepts one socket at a time and serves it to completion.
' A socket that sends the handshake magic runs the framed session; any other socket is piped over
' loopback into a hidden legacy viewer that takes over the display. The session thread decodes
' frames into a shared back bitmap, a monitor list, capability bits and chat, and sends input,
' drawings and share frames through the current FrameWriter. Work that touches the UI is posted
' through RaiseUi. The bitmap and monitor list are guarded by mLock.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace JRemote2
<ToolboxItem(True)>
Partial Public Class JRemoteViewer2
    Implements IMessageFilter

    Public Event Connected(ByVal aSender As Object, ByVal aSocketEventArgs As SocketEventArgs)
    Public Event Disconnected As EventHandler
    Public Event ReverseOpened As EventHandler
    Public Event ReverseClosed As EventHandler
    Public Event ReverseConnected(ByVal aSender As Object, ByVal aSocketEventArgs As SocketEventArgs)
    Public Event ReverseDisconnected As EventHandler
    Public Event ReceiveChatMessage(ByVal aSender As Object, ByVal aMessage As String)
    Public Event ReceivServerInfo As EventHandler(Of ServerInfoEventArgs)
    Public Event ThrowErrorsBack(ByVal sMsg As String)
    Public Event MonitorsChanged As EventHandler
    Public Event ShareStateChanged As EventHandler

    ''' <summary>
    ''' Capability bits reported by the remote in frame type 6. Bit value 1 enables CanShareScreen
    ''' and bit value 2 enables CanDraw; it is reset to 0 when a session starts and when it ends.
    ''' </summary>
    Private mRemoteCaps As Int32

    ''' <summary>
    ''' Current outgoing screen share, or Nothing. StopShareCore swaps it out atomically, so
    ''' whichever caller removes a given sharer is the only one that stops it.
    ''' </summary>
    Private mSharer As ScreenSharer
    ''' <summary>
    ''' Replaced as a whole, never edited in place, and always under mLock, so copies handed out by
    ''' Monitors stay consistent.
    ''' </summary>
    Private mMonitors As New List(Of MonitorInfo)()
    ''' <summary>
    ''' -1 means no valid selection. OnMonitors sets it only when the remote's index falls inside
    ''' the received list.
    ''' </summary>
    Private mSelectedMonitor As Int32 = -1

    ''' <summary>
    ''' Debounce for sharp-frame requests. Each resize that lands near 1:1 restarts it, so a request
    ''' goes out only after the size has held for 300 ms.
    ''' </summary>
    Private WithEvents tmrSharp As New System.Windows.Forms.Timer() With {.Interval = 300}
    Private mHost As String = ""
    Private mPort As Int32
    Private mIsControl As Boolean = True
    Private mIsDomain As Boolean
    Private mIsReverse As Boolean = True

    Private mSavePath As String = ""

    ''' <summary>
    ''' mListener and mListening are set on the UI thread and read by the accept thread. The loop
    ''' compares its own listener against mListener, so a replaced or cleared listener ends it.
    ''' </summary>
    Private mListener As TcpListener
    Private mListening As Boolean
    ''' <summary>
    ''' Socket currently being served. Disconnect closes it, which breaks whichever read loop
    ''' (framed or legacy) is blocked on it.
    ''' </summary>
    Private mSession As Socket
    ''' <summary>
    ''' Non-Nothing only while a framed session runs. Every user copies it into a local first,
    ''' because the session thread clears it on exit.
    ''' </summary>
    Private mWriter As FrameWriter
    ''' <summary>
    ''' True from the start of RunSession until its Finally block; it gates control, drawing,
    ''' sharing and sharp requests.
    ''' </summary>
    Private mSessionActive As Boolean
    Private mRemoteEp As EndPoint

    Private ReadOnly mLock As New Object()
    ''' <summary>
    ''' Back buffer at the remote's pixel size. Tiles are drawn into it and OnPaint copies or scales
    ''' it onto the control.
    ''' </summary>
    Private mBack As Bitmap
    Private mBackG As Graphics
    ''' <summary>
    ''' Remote screen size in pixels. All coordinate mapping divides by it, so every mapping method
    ''' first checks that it is positive.
    ''' </summary>
    Private mRemoteSize As Size
    ''' <summary>
    ''' Used only in the scaled paint path. Its wrap mode is set once in the constructor.
    ''' </summary>
    Private ReadOnly mAttr As New ImageAttributes()

    ''' <summary>
    ''' Mouse-move coalescing at 15 ms. Only the latest pending point is kept, and moves between
    ''' ticks are dropped.
    ''' </summary>
    Private WithEvents tmrMouse As New System.Windows.Forms.Timer() With {.Interval = 15}
    Private mPendingMove As Boolean
    Private mPendingPt As Point

    ''' <summary>
    ''' Keeps the application-wide message filter registered at most once; Dispose removes it.
    ''' </summary>
    Private mFilterAdded As Boolean

    Private WithEvents mLegacy As JRemoteClient.JRemoteViewer
    ''' <summary>
    ''' Loopback port picked by EnsureLegacyViewer, on which the legacy viewer listens and the proxy
    ''' connects.
    ''' </summary>
    Private mLegacyPort As Int32
    ''' <summary>
    ''' True while raw bytes are being proxied to the legacy viewer. It suppresses this control's
    ''' own painting, input and drawing.
    ''' </summary>
    Private mLegacyActive As Boolean
    ''' <summary>
    ''' Finished marks kept in remote pixel coordinates, so they stay aligned with the remote screen
    ''' at any control size; capped at 200.
    ''' </summary>
    Private ReadOnly mShapes As New List(Of DrawShape)()
    Private mCurShape As DrawShape
    Private mDrawMode As Boolean

    Public Sub New()
        MyBase.New()
        ' The control paints everything itself, double buffered. Selectable lets it take focus so
        ' keyboard messages pass the ContainsFocus test in PreFilterMessage.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.Selectable, True)
        BackColor = Color.Black
        ImeMode = System.Windows.Forms.ImeMode.Disable
        TabStop = True
        ' With bilinear scaling, pixels at the source rectangle's edge sample mirrored neighbours
        ' instead of blending toward the outside.
        mAttr.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
    End Sub

    Public Event DrawModeChanged As EventHandler

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DrawTool As DrawTool = DrawTool.Circle

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DrawColor As Color = Color.FromArgb(235, 30, 30)

    <Browsable(False)>
    Public ReadOnly Property CanDraw As Boolean
        Get
            ' Drawing needs a framed (non-legacy) session with a live writer, capability bit 2
            ' from the remote, and a known remote size for coordinate mapping.
            Return mSessionActive AndAlso Not mLegacyActive AndAlso mWriter IsNot Nothing AndAlso (mRemoteCaps And 2) <> 0 AndAlso mRemoteSize.Width > 0
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property DrawMode As Boolean
        Get
            Return mDrawMode
        End Get
        Set(ByVal value As Boolean)
            ' Returning on equal values means DrawModeChanged fires only on a real change. Any
            ' half-drawn shape is dropped on every change.
            If value = mDrawMode Then Return
            mDrawMode = value
            mCurShape = Nothing
            Cursor = If(value, Cursors.Cross, Cursors.Default)
            RaiseEvent DrawModeChanged(Me, EventArgs.Empty)
            Invalidate()

            ' Activation is posted rather than called directly, so it runs after the current
            ' message has been handled. The Try covers the handle being destroyed between the
            ' check and the call.
            If value AndAlso IsHandleCreated Then
                Try
                    BeginInvoke(New Action(AddressOf ActivateForDrawing))
                Catch ex As Exception
                End Try
            End If
        End Set
    End Property

    ' focus the hosting form and this control so clicks go to drawing
    Private Sub ActivateForDrawing()
        Try
            ' Re-checks the mode because it may have been switched off between posting and
            ' running.
            If Not mDrawMode OrElse IsDisposed Then Return
            Dim f As Form = FindForm()
            If f IsNot Nothing AndAlso Not f.ContainsFocus Then f.Activate()
            If Not Focused Then Focus()
            ' Releases any mouse capture so the next press starts a fresh drawing gesture on this
            ' control.
            Capture = False
            If ClientRectangle.Contains(PointToClient(MousePosition)) Then
                Cursor.Current = Cursors.Cross
                ' Assigning the position to itself makes the system re-evaluate the pointer, so
                ' the cross cursor shows without the user moving the mouse.
                Cursor.Position = Cursor.Position
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ClearDrawing()
        mShapes.Clear()
        mCurShape = Nothing
        Invalidate()
        Dim w As FrameWriter = mWriter
        ' Local marks are always cleared, but the remote is told (frame 142) only when it
        ' advertised drawing support.
        If w IsNot Nothing AndAlso (mRemoteCaps And 2) <> 0 Then
            w.Send(142, Nothing)
        End If
    End Sub

    Private Function DrawingActive() As Boolean
        ' Draw mode alone is not enough. Without the remote capability, mouse events fall through
        ' to remote control instead.
        Return mDrawMode AndAlso CanDraw
    End Function

    ' Map remote screen pixels onto this control's client area.
    Private Function FromRemote(ByVal pt As Point) As PointF
        Dim cs As Size = ClientSize
        ' Returns (0,0) when either size is unknown, so shapes collapse to the corner instead of
        ' causing a division by zero.
        If cs.Width <= 0 OrElse cs.Height <= 0 OrElse mRemoteSize.Width <= 0 OrElse mRemoteSize.Height <= 0 Then Return PointF.Empty
        ' Near 1:1 the points are used unscaled, matching the unscaled copy done in OnPaint.
        If IsNearActual(cs, mRemoteSize) Then Return New PointF(pt.X, pt.Y)
        ' Example: remote 1920x1080 on a 960x540 client maps remote (100,200) to (50,100).
        Return New PointF(CSng(pt.X * CDbl(cs.Width) / mRemoteSize.Width), CSng(pt.Y * CDbl(cs.Height) / mRemoteSize.Height))
    End Function

    Private Function ViewScale() As Single
        Dim cs As Size = ClientSize
        If mRemoteSize.Width <= 0 OrElse cs.Width <= 0 OrElse IsNearActual(cs, mRemoteSize) Then Return 1.0F
        ' Scale factor applied to stroke widths, taken from width only and floored at 0.35. For
        ' example, a 640-wide client on a 1920 remote gives 0.333, which is raised to 0.35.
        Return CSng(Math.Max(0.35, cs.Width / mRemoteSize.Width))
    End Function

    Private Sub PaintShapes(ByVal g As Graphics)
        If mShapes.Count = 0 AndAlso mCurShape Is Nothing Then Return
        Dim vs As Single = ViewScale()
        Dim conv As Func(Of Point, PointF) = AddressOf FromRemote
        ' Committed shapes are painted first, and the shape being dragged is painted on top of
        ' them.
        For Each s As DrawShape In mShapes
            s.Render(g, conv, vs)
        Next
        If mCurShape IsNot Nothing Then mCurShape.Render(g, conv, vs)
    End Sub

    Private Sub DrawMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        ' Each new shape captures the current tool and colour, so changing DrawTool or DrawColor
        ' later does not alter shapes already made.
        mCurShape = New DrawShape() With {.Tool = DrawTool, .Argb = DrawColor.ToArgb(), .Width = 5}
        Dim p As Point = ToRemote(e.Location)
        mCurShape.Points.Add(p)
        ' Non-pen tools keep exactly two points, an anchor and a moving end. The pen starts with
        ' one point and grows.
        If DrawTool <> DrawTool.Pen Then
            mCurShape.Points.Add(p)
        End If
        Invalidate()
    End Sub

    Private Sub DrawMouseMove(ByVal e As MouseEventArgs)
        If mCurShape Is Nothing OrElse (e.Button And MouseButtons.Left) = 0 Then Return
        Dim p As Point = ToRemote(e.Location)
        If mCurShape.Tool = DrawTool.Pen Then
            Dim last As Point = mCurShape.Points(mCurShape.Points.Count - 1)
            ' Pen points closer than 3 remote pixels (Manhattan distance) to the last point are
            ' skipped to limit the point count.
            If Math.Abs(last.X - p.X) + Math.Abs(last.Y - p.Y) < 3 Then Return
            ' Past 4000 points further movement is ignored, but the stroke still completes on
            ' mouse-up.
            If mCurShape.Points.Count < 4000 Then mCurShape.Points.Add(p)
        Else
            ' For shapes such as circles, only the second point follows the mouse.
            mCurShape.Points(1) = p
        End If
        Invalidate()
    End Sub

    Private Sub DrawMouseUp(ByVal e As MouseEventArgs)
        If mCurShape Is Nothing OrElse e.Button <> MouseButtons.Left Then Return
        Dim s As DrawShape = mCurShape
        mCurShape = Nothing
        mShapes.Add(s)
        ' Keeps at most 200 committed shapes by dropping the oldest.
        If mShapes.Count > 200 Then mShapes.RemoveAt(0)
        Invalidate()
        Dim w As FrameWriter = mWriter
        If w IsNot Nothing Then
            ' The finished shape goes out as frame 141 in its packed form. No capability check is
            ' made here; it relies on drawing having been active when the shape started.
            w.Send(141, s.Pack())
        End If
    End Sub

    <Browsable(False)>
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reports whether the listener is open, not whether a remote machine is attached;
            ' IsRemoteConnected covers that.
            Return mListening
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property IsControl As Boolean
        Get
            Return mIsControl
        End Get
        Set(ByVal aValue As Boolean)
            mIsControl = aValue
            ' Kept in step so a legacy session that starts later honours the same control setting.
            If mLegacy IsNot Nothing Then
                mLegacy.IsControl = aValue
            End If
        End Set
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SavePath As String
        Get
            Return mSavePath
        End Get
        Set(ByVal aValue As String)
            mSavePath = aValue
        End Set
    End Property
    <Browsable(False)>
    Public Property FileTransPort As String

    <Browsable(False)>
    Public ReadOnly Property IsLegacyMode As Boolean
        Get
            Return mLegacyActive
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property Monitors As List(Of MonitorInfo)
        Get
            SyncLock mLock
                ' Returns a copy so callers can enumerate it while the session thread replaces the
                ' list.
                Return New List(Of MonitorInfo)(mMonitors)
            End SyncLock
        End Get
    End Property
    <Browsable(False)>
    Public ReadOnly Property SelectedMonitor As Int32
        Get
            Return mSelectedMonitor
        End Get
    End Property

    Public Sub SelectMonitor(ByVal index As Int32)
        Dim w As FrameWriter = mWriter
        ' SelectedMonitor is not changed here. It changes only when the remote answers with a new
        ' monitor frame (type 5).
        If w Is Nothing OrElse mLegacyActive Then Return
        w.Send(135, BitConverter.GetBytes(index))
    End Sub

    ' ask the host for a sharp frame
    Public Sub RequestSharp()
        Dim w As FrameWriter = mWriter
        If w Is Nothing OrElse mLegacyActive Then Return
        ' Frame 134 with payload {1}; ignored when no framed session is running.
        w.Send(134, New Byte() {1})
    End Sub

    Private Function IsNearActual(ByVal cs As Size, ByVal rs As Size) As Boolean
        ' Allows 2 px of slack per axis. For example, a 1918x1081 client showing a 1920x1080
        ' remote counts as actual size, so it is painted unscaled.
        Return rs.Width > 0 AndAlso rs.Height > 0 AndAlso Math.Abs(cs.Width - rs.Width) <= 2 AndAlso Math.Abs(cs.Height - rs.Height) <= 2
    End Function

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' Stop then Start restarts the 300 ms interval, so a burst of resizes yields a single
        ' request.
        If mSessionActive AndAlso Not mLegacyActive AndAlso IsNearActual(ClientSize, mRemoteSize) Then
            tmrSharp.Stop()
            tmrSharp.Start()
        End If
    End Sub

    Private Sub tmrSharp_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrSharp.Tick
        ' One-shot timer. The conditions are checked again because the session or the size may
        ' have changed during the delay.
        tmrSharp.Stop()
        If mSessionActive AndAlso IsNearActual(ClientSize, mRemoteSize) Then RequestSharp()
    End Sub

    Private Sub OnMonitors(ByVal p As Byte())
        Dim sel As Int32
        Dim list As List(Of MonitorInfo) = Nothing
        ' A payload that fails to unpack is ignored, and the previous list stays.
        If Not MonitorInfo.Unpack(p, sel, list) Then Return
        SyncLock mLock
            mMonitors = list
            mSelectedMonitor = If(sel >= 0 AndAlso sel < list.Count, sel, -1)
        End SyncLock
        RaiseUi(Sub() RaiseEvent MonitorsChanged(Me, EventArgs.Empty))
    End Sub

    Private Sub ClearMonitors()
        Dim had As Boolean
        SyncLock mLock
            had = mMonitors.Count > 0
            mMonitors = New List(Of MonitorInfo)()
            mSelectedMonitor = -1
        End SyncLock
        ' Listeners hear about the clear only if there was a list to lose.
        If had Then RaiseUi(Sub() RaiseEvent MonitorsChanged(Me, EventArgs.Empty))
    End Sub

    <Browsable(False)>
    Public ReadOnly Property IsRemoteConnected As Boolean
        Get
            ' True for either kind of attached remote, framed or legacy.
            Return mSessionActive OrElse mLegacyActive
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property CanShareScreen As Boolean
        Get
            ' Sharing needs a framed session with a writer and capability bit 1 from the remote.
            Return mSessionActive AndAlso Not mLegacyActive AndAlso mWriter IsNot Nothing AndAlso (mRemoteCaps And 1) <> 0
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property IsSharing As Boolean
        Get
            Return mSharer IsNot Nothing
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property ShareControl As Boolean
        Get
            Dim s As ScreenSharer = mSharer
            Return s IsNot Nothing AndAlso s.IsControl
        End Get
    End Property

    Public Function StartShare(ByVal control As Boolean, ByVal deviceName As String) As Boolean
        If Not CanShareScreen Then Return False
        Dim w As FrameWriter = mWriter
        If w Is Nothing Then Return False
        Dim existing As ScreenSharer = mSharer
        ' When a share already exists, only its control flag changes, and the remote is told again
        ' through frame 136.
        If existing IsNot Nothing Then
            existing.IsControl = control
            w.Send(136, New Byte() {If(control, CByte(1), CByte(0))})
            RaiseUi(Sub() RaiseEvent ShareStateChanged(Me, EventArgs.Empty))
            Return True
        End If
        ' The announce frame is written before the sharer starts, so on the same writer it
        ' precedes anything the sharer sends.
        w.Send(136, New Byte() {If(control, CByte(1), CByte(0))})
        Dim s As New ScreenSharer(w, deviceName, control)
        ' When the sharer ends on its own, it is stopped and the remote is notified. The closure
        ' targets this particular sharer, so it has no effect once a different one is current.
        AddHandler s.Ended, Sub(o, ev) StopShareCore(s, True)
        mSharer = s
        s.Start()
        RaiseUi(Sub() RaiseEvent ShareStateChanged(Me, EventArgs.Empty))
        Return True
    End Function

    Public Sub StopShare()
        StopShareCore(mSharer, True)
    End Sub

    Private Sub StopShareCore(ByVal only As ScreenSharer, ByVal notify As Boolean)
        ' Only the caller whose CompareExchange actually removes this sharer continues. Repeated
        ' or stale calls from Ended, StopShare, frame 10 or session teardown return here.
        If only Is Nothing OrElse Interlocked.CompareExchange(Of ScreenSharer)(mSharer, Nothing, only) IsNot only Then Return
        only.Stop()
        ' notify is False when the remote ended the share itself (frame 10) or the session is
        ' closing, so no frame 137 is sent back in those cases.
        If notify Then
            Dim w As FrameWriter = mWriter
            If w IsNot Nothing Then
                w.Send(137, Nothing)
            End If
        End If
        RaiseUi(Sub() RaiseEvent ShareStateChanged(Me, EventArgs.Empty))
    End Sub

    Public Function GetServerInfo() As ServerInfo
        ' A snapshot of the current endpoint and size; both are Nothing or empty before a session.
        Return New ServerInfo() With {.ConnectionInfo = mRemoteEp, .CaptureBitmapSize = mRemoteSize}
    End Function

    Public Sub Initialize(ByVal aIsControl As Boolean, ByVal aIsDomain As Boolean, ByVal aHost As String)
        ' This overload keeps the previously set port.
        Initialize(aIsControl, aIsDomain, aHost, mPort, 0, True, "")
    End Sub

    Public Sub Initialize(ByVal aIsControl As Boolean, ByVal aIsDomain As Boolean, ByVal aHost As String, ByVal aPort As Int32, ByVal aFileTransPort As Int32)
        Initialize(aIsControl, aIsDomain, aHost, aPort, aFileTransPort, True, "")
    End Sub

    Public Sub Initialize(ByVal aIsControl As Boolean, ByVal aIsDomain As Boolean, ByVal aHost As String, ByVal aPort As Int32, ByVal aFileTransPort As Int32, ByVal aIsReverseConnection As Boolean)
        Initialize(aIsControl, aIsDomain, aHost, aPort, aFileTransPort, aIsReverseConnection, "")
    End Sub

    Public Sub Initialize(ByVal aIsControl As Boolean, ByVal aIsDomain As Boolean, ByVal aHost As String, ByVal aPort As Int32, ByVal aFileTransPort As Int32, ByVal aIsReverseConnection As Boolean, ByVal aSavePath As String)
        ' Goes through the property so an existing legacy viewer receives the same control
        ' setting.
        IsControl = aIsControl
        mIsDomain = aIsDomain
        mHost = If(aHost, "")
        mPort = aPort
        mIsReverse = aIsReverseConnection
        mSavePath = If(aSavePath, "")
    End Sub

    Public Sub Connect()
        ' A second call while already listening does nothing.
        If mListening Then Return
        Try
            ' An empty host with mIsDomain off binds all interfaces. Otherwise the host is
            ' resolved through DNS and the first IPv4 address is used, or the host is parsed as a
            ' literal IP.
            Dim addr As IPAddress = IPAddress.Any
            If mIsDomain Then
                For Each ip As IPAddress In Dns.GetHostEntry(mHost).AddressList
                    If ip.AddressFamily = AddressFamily.InterNetwork Then
                        addr = ip
                        Exit For
                    End If
                Next
            ElseIf mHost <> "" Then
                addr = IPAddress.Parse(mHost)
            End If
            mListener = New TcpListener(addr, mPort)
            mListener.Start()
            mListening = True
        Catch ex As Exception
            mListening = False
            RaiseEvent ThrowErrorsBack(ex.Message)
            Return
        End Try

        ' The filter lets PreFilterMessage see key messages before any focused child or menu
        ' handles them.
        If Not mFilterAdded Then
            Application.AddMessageFilter(Me)
            mFilterAdded = True
        End If
        ' The thread receives this exact listener instance, so it can notice when Disconnect or a
        ' later Connect replaces it.
        Dim l As TcpListener = mListener
        Dim t As New Thread(Sub() AcceptLoop(l)) With {.IsBackground = True, .Name = "JRemote2-Accept"}
        t.Start()

        RaiseUi(Sub() RaiseEvent ReverseOpened(Me, EventArgs.Empty))
    End Sub

    Public Sub Disconnect()
        ' The flag is cleared before the listener is stopped. AcceptLoop then treats its accept
        ' failure as a deliberate stop and does not raise ReverseClosed.
        mListening = False
        Dim l As TcpListener = mListener
        mListener = Nothing
        Try
            If l IsNot Nothing Then l.[Stop]()
        Catch ex As Exception
        End Try
        ' Closing the served socket makes the session or proxy read fail, which runs that path's
        ' cleanup on its own thread.
        Proto.SafeClose(mSession)
    End Sub

    Public Sub Clear()
        SyncLock mLock
            If mBackG IsNot Nothing Then mBackG.Clear(Color.Black)
        End SyncLock
        If mLegacy IsNot Nothing Then
            Try
                mLegacy.Clear()
            Catch ex As Exception
            End Try
        End If
        Invalidate()
    End Sub

    Public Sub SendMessage(ByVal aMessage As String)
        If mLegacyActive AndAlso mLegacy IsNot Nothing Then
            mLegacy.SendMessage(aMessage)
            Return
        End If
        Dim w As FrameWriter = mWriter
        If w IsNot Nothing Then
            w.Send(132, Encoding.UTF8.GetBytes(If(aMessage, "")))
        End If
    End Sub

    Private Sub AcceptLoop(ByVal l As TcpListener)
        ' Connections are served one after another on this thread; the next accept happens only
        ' after the current connection ends.
        While mListening AndAlso ReferenceEquals(l, mListener)
            Dim s As Socket
            Try
                s = l.AcceptSocket()
            Catch ex As Exception
                ' Only an unexpected accept failure on a listener that is still current is
                ' reported as a close.
                If mListening AndAlso ReferenceEquals(l, mListener) Then
                    mListening = False
                    RaiseUi(Sub() RaiseEvent ReverseClosed(Me, EventArgs.Empty))
                End If
                Exit While
            End Try
            mSession = s
            mRemoteEp = Nothing
            Try
                ' The endpoint read is guarded because the socket may already be unusable; in that
                ' case mRemoteEp stays Nothing.
                mRemoteEp = s.RemoteEndPoint
            Catch ex As Exception
            End Try
            Dim sea As New SocketEventArgs(s)
            RaiseUi(Sub() RaiseEvent ReverseConnected(Me, sea))
            Try
                HandleConnection(s)
            Catch ex As Exception
            End Try
            ' Runs after either kind of session ends, so every accepted socket is closed and
            ' ReverseDisconnected follows ReverseConnected.
            Proto.SafeClose(s)
            mSession = Nothing
            RaiseUi(Sub() RaiseEvent ReverseDisconnected(Me, EventArgs.Empty))
        End While
    End Sub

    Private Sub HandleConnection(ByVal s As Socket)
        s.NoDelay = True
        ' Receive buffer of 256 KB (1 << 18).
        s.ReceiveBufferSize = 1 << 18
        Dim hello As Byte() = New Byte(Proto.Magic.Length - 1) {}
        ' Waits up to 3000 ms for the handshake bytes; got is the number actually read, which can
        ' be fewer or zero.
        Dim got As Int32 = Proto.ReadWithin(s, hello, Proto.Magic.Length, 3000)
        If Proto.IsMagic(hello, got) Then
            ' The magic is echoed back so the peer knows this side speaks the framed protocol.
            s.Send(Proto.Magic)
            RunSession(s)
        Else
            ' Bytes already consumed while probing are handed on, so the legacy client's stream
            ' reaches its viewer complete. When got is 0 this is an empty array.
            Dim pre As Byte() = New Byte(got - 1) {}
            Array.Copy(hello, pre, got)
            RunLegacyProxy(s, pre)
        End If
    End Sub

    Private Sub RunSession(ByVal s As Socket)
        Dim w As New FrameWriter(s)
        mWriter = w
        mSessionActive = True
        ' A 20 s receive timeout makes a silent peer raise an exception and end the loop.
        s.ReceiveTimeout = 20000
        mRemoteCaps = 0
        MonitorList.MakeThreadDpiAware()
        ' Sends frame 133 with no payload every 5 s on a thread-pool timer until it is disposed in
        ' Finally.
        Dim hb As New Threading.Timer(Sub(o) w.Send(133, Nothing), Nothing, 5000, 5000)
        Dim hdr As Byte() = New Byte(4) {}
        Dim t As Byte
        Dim body As Byte() = Nothing
        Try
            ' ReadFrame fills t and body and returns False at end of stream. Frame types not
            ' listed below are skipped.
            While Proto.ReadFrame(s, hdr, t, body)
                Select Case t
                    Case 1
                        OnServerInfo(BitConverter.ToInt32(body, 0), BitConverter.ToInt32(body, 4))
                    Case 2
                        ' A tile frame starts with a 4-byte sequence number. It is acknowledged
                        ' with frame 129 only after the tiles are applied.
                        Dim seq As Int32 = BitConverter.ToInt32(body, 0)
                        ApplyTiles(body)
                        w.Send(129, BitConverter.GetBytes(seq))
                    Case 3
                        Dim msg As String = Encoding.UTF8.GetString(body)
                        RaiseUi(Sub() RaiseEvent ReceiveChatMessage(Me, msg))
                    Case 5
                        OnMonitors(body)
                    Case 6
                        ' Capability frames shorter than 4 bytes are ignored. A new value may
                        ' change CanShareScreen, hence the ShareStateChanged event.
                        If body.Length >= 4 Then
                            mRemoteCaps = BitConverter.ToInt32(body, 0)
                            RaiseUi(Sub() RaiseEvent ShareStateChanged(Me, EventArgs.Empty))
                        End If
                    ' Frames 7, 8, 9 and 11 are passed to the current sharer and dropped when
                    ' there is none.
                    Case 7
                        Dim sh As ScreenSharer = mSharer
                        If sh IsNot Nothing AndAlso body.Length >= 4 Then
                            sh.OnAck(BitConverter.ToInt32(body, 0))
                        End If
                    Case 8
                        Dim sh As ScreenSharer = mSharer
                        If sh IsNot Nothing Then sh.OnMouse(body)
                    Case 9
                        Dim sh As ScreenSharer = mSharer
                        If sh IsNot Nothing Then sh.OnKey(body)
                    Case 11
                        Dim sh As ScreenSharer = mSharer
                        If sh IsNot Nothing AndAlso body.Length >= 4 Then sh.SelectMonitor(BitConverter.ToInt32(body, 0))
                    Case 10
                        ' The remote ended the share itself, so it is stopped without sending
                        ' frame 137 back.
                        StopShareCore(mSharer, False)
                End Select
            End While
        Catch ex As Exception
        Finally
            hb.Dispose()
            ' Teardown order matters. The sharer stops and marks are cleared while the writer
            ' still exists; mWriter is cleared before w is disposed, so other threads stop copying
            ' it; the old picture is then blanked.
            StopShareCore(mSharer, False)
            ' The shape lists and DrawMode are touched only on the UI thread, so this reset is
            ' posted there.
            RaiseUi(Sub()
                        mShapes.Clear()
                        mCurShape = Nothing
                        DrawMode = False
                    End Sub)
            mSessionActive = False
            mRemoteCaps = 0
            RaiseUi(Sub() RaiseEvent ShareStateChanged(Me, EventArgs.Empty))
            ClearMonitors()
            mWriter = Nothing
            w.Dispose()
            SyncLock mLock
                If mBackG IsNot Nothing Then mBackG.Clear(Color.Black)
            End SyncLock
            RaiseUi(Sub() Invalidate())
        End Try
    End Sub

    Private Sub OnServerInfo(ByVal w As Int32, ByVal h As Int32)
        ' Sizes outside 1..16384 on either axis are ignored, which caps the back buffer
        ' allocation.
        If w <= 0 OrElse h <= 0 OrElse w > 16384 OrElse h > 16384 Then Return
        SyncLock mLock
            ' The buffer is reallocated only when the size changes, so a repeated server-info
            ' frame keeps the current picture.
            If mBack Is Nothing OrElse mBack.Width <> w OrElse mBack.Height <> h Then
                If mBackG IsNot Nothing Then mBackG.Dispose()
                If mBack IsNot Nothing Then mBack.Dispose()
                mBack = New Bitmap(w, h, PixelFormat.Format32bppRgb)
                mBackG = Graphics.FromImage(mBack)
                ' SourceCopy makes tiles overwrite pixels instead of blending. Nearest-neighbour
                ' keeps an image tile pixel-exact when it is drawn at its own size.
                mBackG.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                mBackG.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                mBackG.Clear(Color.Black)
            End If
            mRemoteSize = New Size(w, h)
        End SyncLock
        Dim info As ServerInfo = GetServerInfo()
        RaiseUi(Sub()
                    RaiseEvent ReceivServerInfo(Me, New ServerInfoEventArgs(info))
                    Invalidate()
                End Sub)
    End Sub

    Private Sub ApplyTiles(ByVal p As Byte())
        ' The payload starts with the 4-byte sequence and a 2-byte tile count. Each tile then has
        ' a 13-byte header (x, y, w, h as UInt16, a format byte, an Int32 length) followed by that
        ' many data bytes.
        Dim count As UInt16 = BitConverter.ToUInt16(p, 4)
        Dim pos As Int32 = 6
        Dim dirty As Rectangle = Rectangle.Empty
        For i As Int32 = 0 To count - 1
            Dim x As Int32 = BitConverter.ToUInt16(p, pos)
            Dim y As Int32 = BitConverter.ToUInt16(p, pos + 2)
            Dim w As Int32 = BitConverter.ToUInt16(p, pos + 4)
            Dim h As Int32 = BitConverter.ToUInt16(p, pos + 6)
            Dim fmt As Byte = p(pos + 8)
            Dim len As Int32 = BitConverter.ToInt32(p, pos + 9)
            pos += 13
            ' A negative length, or one running past the payload, stops processing, and the tiles
            ' applied so far are kept. Example: the first header at 6 with len 100 puts the data
            ' at 19..118 and the next header at 119.
            If len < 0 OrElse len > p.Length - pos Then Exit For
            Dim r As New Rectangle(x, y, w, h)
            Try
                If fmt = 3 Then
                    ' Format 3 is a solid fill whose 4 data bytes give the colour; alpha is forced
                    ' to 255 so the fill is opaque.
                    Dim c As Color = Color.FromArgb(255, Color.FromArgb(BitConverter.ToInt32(p, pos)))
                    SyncLock mLock
                        If mBackG IsNot Nothing Then
                            Using sb As New SolidBrush(c)
                                mBackG.FillRectangle(sb, r)
                            End Using
                        End If
                    End SyncLock
                Else
                    ' Any other format is decoded by GDI+ straight from the payload slice without
                    ' copying it, then drawn stretched to the tile rectangle.
                    Using ms As New MemoryStream(p, pos, len, False)
                        Using img As Image = Image.FromStream(ms, False, False)
                            SyncLock mLock
                                If mBackG IsNot Nothing Then mBackG.DrawImage(img, r, 0, 0, w, h, GraphicsUnit.Pixel)
                            End SyncLock
                        End Using
                    End Using
                End If
            Catch ex As Exception
            End Try
            pos += len
            dirty = If(dirty.IsEmpty, r, Rectangle.Union(dirty, r))
        Next
        If Not dirty.IsEmpty Then
            ' Only the union of updated tiles, mapped to client space, is repainted.
            RaiseUi(Sub() Invalidate(ToClient(dirty)))
        End If
    End Sub

    ' Map a remote-pixel rect onto the control's client space (grown a little).
    Private Function ToClient(ByVal r As Rectangle) As Rectangle
        Dim rs As Size = mRemoteSize
        ' With no remote size known, the whole client area is returned.
        If rs.Width <= 0 OrElse rs.Height <= 0 Then Return ClientRectangle
        Dim cs As Size = ClientSize
        If IsNearActual(cs, rs) Then Return Rectangle.Inflate(r, 2, 2)
        ' Edges are floored and ceiled, then grown 2 px to cover bilinear spill. Example: remote
        ' 1920x1080 on a 960x540 client maps (100,100,50,50) to left/top 48 and right/bottom 77.
        Dim left As Int32 = CInt(Math.Floor(r.Left * CDbl(cs.Width) / rs.Width)) - 2
        Dim top As Int32 = CInt(Math.Floor(r.Top * CDbl(cs.Height) / rs.Height)) - 2
        Dim right As Int32 = CInt(Math.Ceiling(r.Right * CDbl(cs.Width) / rs.Width)) + 2
        Dim bottom As Int32 = CInt(Math.Ceiling(r.Bottom * CDbl(cs.Height) / rs.Height)) + 2
        Return Rectangle.FromLTRB(left, top, right, bottom)
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' While the legacy viewer covers the control, nothing of the framed session is painted.
        If mLegacyActive Then
            MyBase.OnPaint(e)
            Return
        End If
        Dim g As Graphics = e.Graphics
        Dim cs As Size = ClientSize
        SyncLock mLock
            If mBack Is Nothing OrElse cs.Width <= 0 OrElse cs.Height <= 0 Then
                g.Clear(Color.Black)
                Return
            Else
                Dim bw As Int32 = mBack.Width
                Dim bh As Int32 = mBack.Height
                Dim sx As Double = bw / cs.Width
                Dim sy As Double = bh / cs.Height
                Dim clip As Rectangle = e.ClipRectangle
                If IsNearActual(cs, New Size(bw, bh)) Then
                    ' 1:1 — pure nearest-neighbour copy, lossless
                    g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                    ' At 1:1 only the clipped part is copied, with the same source and destination
                    ' rectangles.
                    Dim view As Rectangle = Rectangle.Intersect(clip, New Rectangle(0, 0, bw, bh))
                    If view.Width > 0 AndAlso view.Height > 0 Then g.DrawImage(mBack, view, view, GraphicsUnit.Pixel)
                    ' A client slightly larger than the bitmap (within the 2 px slack) gets its
                    ' uncovered strips filled with the back colour.
                    If cs.Width > bw OrElse cs.Height > bh Then
                        Using b As New SolidBrush(BackColor)
                            If cs.Width > bw Then g.FillRectangle(b, bw, 0, cs.Width - bw, cs.Height)
                            If cs.Height > bh Then g.FillRectangle(b, 0, bh, cs.Width, cs.Height - bh)
                        End Using
                    End If
                Else
                    ' scaled for fit
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                    g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
                    ' The clip is mapped to source pixels with a 1 px margin for filtering, then
                    ' clamped to the bitmap.
                    Dim x0 As Double = Math.Max(0, Math.Floor(clip.Left * sx) - 1)
                    Dim y0 As Double = Math.Max(0, Math.Floor(clip.Top * sy) - 1)
                    Dim x1 As Double = Math.Min(bw, Math.Ceiling(clip.Right * sx) + 1)
                    Dim y1 As Double = Math.Min(bh, Math.Ceiling(clip.Bottom * sy) + 1)
                    If x1 <= x0 OrElse y1 <= y0 Then Return
                    ' The destination is derived from the rounded source rectangle so both keep
                    ' the same ratio. Example at sx=2 with clip (10,10,20,20): source 19..61 gives
                    ' destination x 10, width 20.
                    Dim dst As New Rectangle(CInt(x0 / sx), CInt(y0 / sy), CInt(x1 / sx) - CInt(x0 / sx), CInt(y1 / sy) - CInt(y0 / sy))
                    g.DrawImage(mBack, dst, CInt(x0), CInt(y0), CInt(x1 - x0), CInt(y1 - y0), GraphicsUnit.Pixel, mAttr)
                End If
            End If
        End SyncLock
        Try
            ' Marks are painted after the lock is released and over the picture. A failure here
            ' leaves the picture painted.
            PaintShapes(g)
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        ' Once a back buffer exists, the framed path paints every pixel, so skipping the erase
        ' avoids flicker.
        If mLegacyActive OrElse mBack Is Nothing Then MyBase.OnPaintBackground(e)
    End Sub

    Private Function CanControl() As Boolean
        ' Input goes to the remote only in a framed session with control enabled and a known
        ' remote size.
        Return mSessionActive AndAlso mIsControl AndAlso Not mLegacyActive AndAlso mRemoteSize.Width > 0
    End Function

    Private Function ToRemote(ByVal pt As Point) As Point
        Dim cs As Size = ClientSize
        ' Inverse of FromRemote, with no clamping. Example: client (50,100) on 960x540 showing
        ' 1920x1080 becomes (100,200).
        If cs.Width <= 0 OrElse cs.Height <= 0 Then Return Point.Empty
        If IsNearActual(cs, mRemoteSize) Then Return pt
        Return New Point(CInt(pt.X * CDbl(mRemoteSize.Width) / cs.Width), CInt(pt.Y * CDbl(mRemoteSize.Height) / cs.Height))
    End Function

    Private Sub SendMouse(ByVal action As Byte, ByVal pt As Point, ByVal wheel As Int32)
        Dim w As FrameWriter = mWriter
        If w Is Nothing Then Return
        Dim r As Point = ToRemote(pt)
        ' 13-byte payload: the action byte, then remote X, remote Y and wheel delta as 4-byte
        ' integers.
        Dim b As Byte() = New Byte(12) {}
        b(0) = action
        Array.Copy(BitConverter.GetBytes(r.X), 0, b, 1, 4)
        Array.Copy(BitConverter.GetBytes(r.Y), 0, b, 5, 4)
        Array.Copy(BitConverter.GetBytes(wheel), 0, b, 9, 4)
        w.Send(130, b)
    End Sub

    Private Sub FlushMove()
        ' The flag is cleared before sending, so the pending point goes out once.
        If mPendingMove Then
            mPendingMove = False
            SendMouse(0, mPendingPt, 0)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If DrawingActive() Then
            DrawMouseMove(e)
            Return
        End If
        If Not CanControl() Then Return
        mPendingPt = e.Location
        mPendingMove = True
        ' The first move after an idle period is sent at once. Later moves wait for the next tick,
        ' so at most one move goes out per 15 ms.
        If Not tmrMouse.Enabled Then
            FlushMove()
            tmrMouse.Start()
        End If
    End Sub

    Private Sub tmrMouse_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrMouse.Tick
        If mPendingMove Then
            FlushMove()
        Else
            ' A tick with nothing pending stops the timer, which re-arms the send-immediately
            ' path.
            tmrMouse.Stop()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Clicking focuses the control so the key filter's ContainsFocus test passes.
        If Not Focused Then Focus()
        If DrawingActive() Then
            DrawMouseDown(e)
            Return
        End If
        If Not CanControl() Then Return
        ' The pointer position is flushed before the button event, so the remote presses at the
        ' clicked point. Action codes are 1/3/5 for left/right/middle down and 2/4/6 for up.
        mPendingPt = e.Location
        mPendingMove = True
        FlushMove()
        Select Case e.Button
            Case MouseButtons.Left
                SendMouse(1, e.Location, 0)
            Case MouseButtons.Right
                SendMouse(3, e.Location, 0)
            Case MouseButtons.Middle
                SendMouse(5, e.Location, 0)
        End Select
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' A stroke that was started still completes, even if drawing became inactive during the
        ' drag.
        If DrawingActive() OrElse mCurShape IsNot Nothing Then
            DrawMouseUp(e)
            Return
        End If
        If Not CanControl() Then Return
        FlushMove()
        Select Case e.Button
            Case MouseButtons.Left
                SendMouse(2, e.Location, 0)
            Case MouseButtons.Right
                SendMouse(4, e.Location, 0)
            Case MouseButtons.Middle
                SendMouse(6, e.Location, 0)
        End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If Not CanControl() Then Return
        Dim hme As HandledMouseEventArgs = TryCast(CObj(e), HandledMouseEventArgs)
        ' Marking the wheel event handled stops it from bubbling to a scrollable parent.
        If hme IsNot Nothing Then hme.Handled = True
        FlushMove()
        ' Action 7 carries the wheel delta in the last four bytes.
        SendMouse(7, e.Location, e.Delta)
    End Sub

    Private Const WmKeyDown As Int32 = &H100
    Private Const WmKeyUp As Int32 = &H101
    Private Const WmSysKeyDown As Int32 = &H104
    Private Const WmSysKeyUp As Int32 = &H105

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Only key-down and key-up messages, including the system variants used with Alt, are
        ' taken; everything else passes through.
        If m.Msg <> WmKeyDown AndAlso m.Msg <> WmKeyUp AndAlso m.Msg <> WmSysKeyDown AndAlso m.Msg <> WmSysKeyUp Then Return False
        ' The filter is application-wide, so keys are captured only while focus is inside this
        ' control and control is allowed.
        If Not CanControl() OrElse Not ContainsFocus Then Return False
        Dim w As FrameWriter = mWriter
        If w Is Nothing Then Return False
        ' The virtual key comes from the low word of wParam. lParam bits 16-23 hold the scan code
        ' and bit 24 the extended-key flag.
        Dim vk As Int32 = CInt(m.WParam.ToInt64() And &HFFFF&)
        Dim lp As Int64 = m.LParam.ToInt64()
        Dim scan As Int32 = CInt((lp >> 16) And &HFF)
        Dim flags As Byte = 0
        ' Flag bit 1 marks key-up and bit 2 marks an extended key; the payload is vk and scan as
        ' UInt16 followed by the flags.
        If m.Msg = WmKeyUp OrElse m.Msg = WmSysKeyUp Then flags = CByte(flags Or 1)
        If ((lp >> 24) And 1) <> 0 Then flags = CByte(flags Or 2)
        Dim b As Byte() = New Byte(4) {}
        Array.Copy(BitConverter.GetBytes(CUShort(vk)), 0, b, 0, 2)
        Array.Copy(BitConverter.GetBytes(CUShort(scan)), 0, b, 2, 2)
        b(4) = flags
        w.Send(131, b)
        ' Returning True swallows the key locally, so it reaches only the remote machine.
        Return True
    End Function

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Claims every key, so arrows, Tab and similar keys reach the control instead of moving
        ' focus.
        Return True
    End Function

    Private Sub RunLegacyProxy(ByVal outer As Socket, ByVal initial As Byte())
        Dim ok As Boolean = False
        Try
            ' The legacy viewer is created on the UI thread. Invoke blocks until it is ready or
            ' has failed.
            Me.Invoke(New Action(Sub() ok = EnsureLegacyViewer()))
        Catch ex As Exception
        End Try
        If Not ok Then Return

        Dim inner As Socket = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Retries the loopback connection every 100 ms for up to 3 s while the legacy viewer
        ' starts listening.
        While inner Is Nothing AndAlso sw.ElapsedMilliseconds < 3000
            Dim c As Socket = Nothing
            Try
                c = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) With {.NoDelay = True}
                c.Connect(New IPEndPoint(IPAddress.Loopback, mLegacyPort))
                inner = c
            Catch ex As Exception
                If c IsNot Nothing Then c.Close()
                Thread.Sleep(100)
            End Try
        End While
        If inner Is Nothing Then Return

        mLegacyActive = True
        RaiseUi(Sub() ShowLegacy(True))
        Try
            ' Replays the probe bytes first, so the legacy viewer sees the client's stream from
            ' its start.
            If initial.Length > 0 Then inner.Send(initial)
            Dim upPump As Thread = New Thread(Sub() Pump(outer, inner)) With {.IsBackground = True, .Name = "JRemote2-LegacyUp"}
            upPump.Start()
            ' The down-direction pump runs on this thread; the up-direction pump runs on its own
            ' thread.
            Pump(inner, outer)
            ' Waits up to 2 s for the other direction to finish after this one stops.
            upPump.Join(2000)
        Catch ex As Exception
        Finally
            Proto.SafeClose(inner)
            mLegacyActive = False
            RaiseUi(Sub() ShowLegacy(False))
        End Try
    End Sub

    Private Shared Sub Pump(ByVal src As Socket, ByVal dst As Socket)
        ' 64 KB copy buffer (buf(65535) holds 65536 bytes).
        Dim buf(65535) As Byte
        Try
            While True
                Dim n As Int32 = src.Receive(buf)
                If n <= 0 Then Exit While
                Dim off As Int32 = 0
                ' Send can accept fewer bytes than asked, so this loops until the whole chunk has
                ' been written.
                While off < n
                    off += dst.Send(buf, off, n - off, SocketFlags.None)
                End While
            End While
        Catch ex As Exception
        End Try
        ' Both sockets are closed when either side ends, which makes the opposite pump's Receive
        ' fail and stop as well.
        Proto.SafeClose(src)
        Proto.SafeClose(dst)
    End Sub

    Private Function EnsureLegacyViewer() As Boolean
        Try
            If mLegacy Is Nothing Then
                ' Binding port 0 lets the system pick a free loopback port. The port is released
                ' straight away so the legacy viewer can listen on it.
                Dim probe As New TcpListener(IPAddress.Loopback, 0)
                probe.Start()
                mLegacyPort = CType(probe.LocalEndpoint, IPEndPoint).Port
                probe.Stop()
                ' The legacy viewer starts hidden and docked, and ShowLegacy reveals it only once
                ' the proxy is connected.
                mLegacy = New JRemoteClient.JRemoteViewer() With {.Dock = DockStyle.Fill, .Visible = False}
                Controls.Add(mLegacy)
                mLegacy.Initialize(mIsControl, False, "127.0.0.1", mLegacyPort, 0, True, "")
            End If
            ' Starts its listener on later calls too, in case it is no longer listening.
            If Not mLegacy.IsConnected Then mLegacy.Connect()
            Return True
        Catch ex As Exception
            RaiseEvent ThrowErrorsBack(ex.Message)
            Return False
        End Try
    End Function

    Private Sub ShowLegacy(ByVal show As Boolean)
        If mLegacy Is Nothing Then Return
        mLegacy.Visible = show
        If show Then
            mLegacy.BringToFront()
            ' Giving the legacy viewer focus routes keyboard input to it.
            mLegacy.Select()
        End If
        Invalidate()
    End Sub

    Private Sub mLegacy_ReceiveChatMessage(ByVal aSender As Object, ByVal aMessage As String) Handles mLegacy.ReceiveChatMessage
        RaiseEvent ReceiveChatMessage(Me, aMessage)
    End Sub

    Private Sub mLegacy_ReceivServerInfo(ByVal sender As Object, ByVal e As JRemoteClient.ServerInfoEventArgs) Handles mLegacy.ReceivServerInfo
        Try
            ' Keeps the remote size in step, so GetServerInfo reports the legacy session's capture
            ' size.
            mRemoteSize = e.ServerInfo.CaptureBitmapSize
            ' Prefers the endpoint of the real accepted socket over the loopback one the legacy
            ' viewer sees.
            Dim info As New ServerInfo() With {.ConnectionInfo = If(mRemoteEp, e.ServerInfo.ConnectionInfo), .CaptureBitmapSize = e.ServerInfo.CaptureBitmapSize}
            RaiseEvent ReceivServerInfo(Me, New ServerInfoEventArgs(info))
        Catch ex As Exception
        End Try
    End Sub

    Private Sub mLegacy_ThrowErrorsBack(ByVal sMsg As String) Handles mLegacy.ThrowErrorsBack
        RaiseEvent ThrowErrorsBack(sMsg)
    End Sub

    Private Sub RaiseUi(ByVal a As System.Action)
        Try
            ' Posts asynchronously when a handle exists. Otherwise the action runs inline on the
            ' calling thread, which happens before creation or after disposal.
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
