' Mirrors a remote screen on a Windows Forms control and turns local mouse and keyboard input into
' control messages. Drawing follows the shared ShareSurface. Its Changed event is marshalled to
' the UI thread with BeginInvoke and turned into an invalidation. OnPaint then redraws only the
' clipped part of the back buffer, holding the surface lock. Input goes the other way: mouse
' points are mapped into remote pixel coordinates through CalcDest and ToRemote and sent as
' message type 8, and keys are caught by an application-wide message filter and sent as type 9.
' Mouse moves are coalesced by a timer, using pending-move state shared by the move, button, wheel
' and tick handlers.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Menu
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Namespace JRemote2
''' <summary>
''' The viewer-side drawing surface. Paints the shared bitmap scaled to fit the
''' client area (aspect-fit, centered, letterboxed), and turns mouse movement,
''' buttons, the wheel and keys into control messages.
''' </summary>
Friend Class ShareView
    Inherits Control
    Implements IMessageFilter

    ''' <summary>
    ''' Shared with the code that fills it; its Lock must be held whenever Back is read, because
    ''' SetSize can replace or dispose the bitmap.
    ''' </summary>
    Private ReadOnly mSurface As ShareSurface
    ''' <summary>
    ''' Called with type 8 for mouse payloads and type 9 for keyboard payloads.
    ''' </summary>
    Private ReadOnly mSend As Action(Of Byte, Byte())   ' (msgType, payload) - queues for the viewer send loop
    ''' <summary>
    ''' Used only on the scaled drawing path in OnPaint.
    ''' </summary>
    Private ReadOnly mAttr As New ImageAttributes()
    ''' <summary>
    ''' Every input handler and the key filter return early while this is False.
    ''' </summary>
    Private mControl As Boolean          ' we may control the shared monitor
    ''' <summary>
    ''' Keeps the filter from being added twice if the handle is recreated, and lets Dispose remove
    ''' it only when it was added.
    ''' </summary>
    Private mFilterAdded As Boolean
    ' Mouse-move throttling: one batched move per ~60Hz instead of a send per OS event.
    Private WithEvents tmrMouse As New Timer() With {.Interval = 15}
    ''' <summary>
    ''' Latest mouse position not yet sent; set by move and button-down, cleared by FlushMove.
    ''' </summary>
    Private mPendingMove As Boolean
    Private mPendingPt As Point
    Private Const Frame As Integer = 0

    ''' <summary>
    ''' The Changed subscription made here is removed in Dispose.
    ''' </summary>
    Public Sub New(surface As ShareSurface, send As Action(Of Byte, Byte()))
        mSurface = surface
        mSend = send
        ' User painting plus double buffering, together with the empty OnPaintBackground, avoids
        ' flicker. ResizeRedraw is needed because CalcDest depends on the client size. Selectable
        ' lets Focus succeed, which the key filter requires.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
               Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw _
               Or ControlStyles.Selectable, True)
        BackColor = Color.FromArgb(40, 40, 40)
        TabStop = True
        ImeMode = Windows.Forms.ImeMode.Disable  ' the message filter delivers every key; no IME interception
        mAttr.SetWrapMode(WrapMode.TileFlipXY)  ' no color bleed at tile borders when scaling
        ' The handler marshals through BeginInvoke, so it works whichever thread raises the event.
        AddHandler mSurface.Changed, AddressOf Surface_Changed
    End Sub

    Public Property IsControl As Boolean
        Get
            Return mControl
        End Get
        Set(value As Boolean)
            ' The cursor shows No while control is off, as a visible hint that input is not
            ' forwarded.
            mControl = value
            Cursor = If(value, System.Windows.Forms.Cursors.Default, System.Windows.Forms.Cursors.No)
        End Set
    End Property

    ''' <summary>
    ''' The filter sees keyboard messages for the whole application before they reach any control.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If Not mFilterAdded Then
            Application.AddMessageFilter(Me)
            mFilterAdded = True
        End If
    End Sub

    ''' <summary>
    ''' Exceptions during cleanup are swallowed, so the base Dispose always runs.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            RemoveHandler mSurface.Changed, AddressOf Surface_Changed
            If mFilterAdded Then Application.RemoveMessageFilter(Me)
            mFilterAdded = False
            tmrMouse.Dispose()
        Catch ex As Exception
        End Try
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' r is in image coordinates. BeginInvoke needs a live handle, hence the check. ToClient runs
    ''' inside the lambda on the UI thread, so the mapping uses the client size at repaint time.
    ''' </summary>
    Private Sub Surface_Changed(r As Rectangle)
        Try
            If IsHandleCreated AndAlso Not IsDisposed Then
                If r.IsEmpty Then
                    BeginInvoke(New Action(Sub() Invalidate()))      ' full repaint (fallback on image change)
                Else
                    BeginInvoke(New Action(Sub() Invalidate(ToClient(r))))   ' only the dirty tile region
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' --------------- geometry / coordinate mapping ---------------

    Private Function RemoteSize() As Size
        ' An absent buffer yields Size.Empty, which makes CalcDest return Empty.
        SyncLock mSurface.Lock
            Dim b = mSurface.Back
            Return If(b Is Nothing, Size.Empty, b.Size)
        End SyncLock
    End Function

    ' Where the image sits inside the current client area: aspect-fit, centered.
    Private Function CalcDest(rs As Size) As Rectangle
        ' Example: a 1920x1080 remote in an 800x600 client gives s = min(0.4167, 0.5556), so
        ' 800x450 at (0,75). A 640x480 remote fits and sits 1:1 at (80,60); images are never
        ' enlarged.
        Dim cs = ClientSize
        Dim avail As New Size(cs.Width - 0, cs.Height - 0)
        ' Empty means either no image or a zero-sized client; callers treat it as nothing to map.
        If rs.Width <= 0 OrElse rs.Height <= 0 OrElse avail.Width <= 0 OrElse avail.Height <= 0 Then
            Return Rectangle.Empty
        End If
        If rs.Width <= avail.Width AndAlso rs.Height <= avail.Height Then
            ' fits: 1:1, centered
            Return New Rectangle(0 + (avail.Width - rs.Width) \ 2, 0 + (avail.Height - rs.Height) \ 2, rs.Width, rs.Height)
        Else
            ' shrink, keeping aspect ratio
            Dim s = Math.Min(avail.Width / rs.Width, avail.Height / rs.Height)
            ' Max(1, ...) keeps a very thin image at least one pixel wide or high.
            Dim w = Math.Max(1, CInt(rs.Width * s))
            Dim h = Math.Max(1, CInt(rs.Height * s))
            Return New Rectangle(0 + (avail.Width - w) \ 2, 0 + (avail.Height - h) \ 2, w, h)
        End If
    End Function

    ''' <summary>
    ''' Scales an image rectangle into client space, rounding outward and padding 2 px so edge
    ''' pixels touched by bilinear filtering are also repainted. Example with d=(0,75,800,450) and
    ''' 1920 wide: tile (64,64,64,64) gives left 26-2=24, top 75+26-2=99, right 54+2=56, bottom
    ''' 75+54+2=131. With no image it returns the whole client area.
    ''' </summary>
    Private Function ToClient(r As Rectangle) As Rectangle
        Dim rs As Size = RemoteSize()
        Dim d As Rectangle = CalcDest(rs)
        If d.IsEmpty Then Return ClientRectangle
        Dim sx = d.Width / rs.Width, sy = d.Height / rs.Height
        Return Rectangle.FromLTRB(d.X + CInt(Math.Floor(r.Left * sx)) - 2,
                                  d.Y + CInt(Math.Floor(r.Top * sy)) - 2,
                                  d.X + CInt(Math.Ceiling(r.Right * sx)) + 2,
                                  d.Y + CInt(Math.Ceiling(r.Bottom * sy)) + 2)
    End Function

    ''' <summary>
    ''' Inverse of CalcDest. Example with the same d: client (400,300) maps to
    ''' x=floor(400*1920/800)=960 and y=floor(225*1080/450)=540. Points in the bars are clamped to
    ''' the nearest image edge, and with no image the result is (0,0).
    ''' </summary>
    Private Function ToRemote(pt As Point) As Point
        Dim rs = RemoteSize(), d = CalcDest(rs)
        If d.IsEmpty Then Return Point.Empty
        Dim x = CInt(Math.Floor((pt.X - d.X) * rs.Width / d.Width))
        Dim y = CInt(Math.Floor((pt.Y - d.Y) * rs.Height / d.Height))
        Return New Point(Math.Max(0, Math.Min(rs.Width - 1, x)), Math.Max(0, Math.Min(rs.Height - 1, y)))
    End Function

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' OnPaint fills the bars itself, so skipping the default erase avoids flicker.
        Return
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Try
            Dim g = e.Graphics, clip = e.ClipRectangle
            ' The lock is held for the whole draw so the bitmap cannot be swapped or drawn into
            ' midway; any exception is swallowed.
            SyncLock mSurface.Lock
                Dim back = mSurface.Back
                Dim d As Rectangle = If(back Is Nothing, Rectangle.Empty, CalcDest(back.Size))
                Using br As New SolidBrush(BackColor)
                    If d.IsEmpty Then
                        g.FillRectangle(br, clip)
                        Return
                    End If
                    ' letterbox/pillarbox bars around the image
                    If d.Top > 0 Then g.FillRectangle(br, 0, 0, ClientSize.Width, d.Top)
                    If d.Bottom < ClientSize.Height Then g.FillRectangle(br, 0, d.Bottom, ClientSize.Width, ClientSize.Height - d.Bottom)
                    If d.Left > 0 Then g.FillRectangle(br, 0, d.Top, d.Left, d.Height)
                    If d.Right < ClientSize.Width Then g.FillRectangle(br, d.Right, d.Top, ClientSize.Width - d.Right, d.Height)
                End Using
                ' Only the invalidated part of the image is redrawn.
                Dim ir = Rectangle.Intersect(clip, d)  ' portion of the image to (re)draw
                If ir.Width <= 0 OrElse ir.Height <= 0 Then Return
                ' At 1:1 the source rectangle is the clip offset by the image origin.
                If d.Width = back.Width AndAlso d.Height = back.Height Then ' 1:1, no resample
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.DrawImage(back, ir, New Rectangle(ir.X - d.X, ir.Y - d.Y, ir.Width, ir.Height), GraphicsUnit.Pixel)
                Else
                    ' HQBilinear per invalidated region = high quality, cheap enough
                    g.InterpolationMode = InterpolationMode.HighQualityBilinear
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    ' The source area under ir is widened by 1 px on each side so the filter has
                    ' neighbours, then clamped to the bitmap. Example: 1920 source onto 800 gives
                    ' sx=2.4, so ir.Left-d.X=24 gives floor(57.6)-1=56.
                    Dim sx = back.Width / d.Width, sy = back.Height / d.Height ' source px per dest px
                    Dim sl = Math.Max(0.0, Math.Floor((ir.Left - d.X) * sx) - 1)
                    Dim st = Math.Max(0.0, Math.Floor((ir.Top - d.Y) * sy) - 1)
                    Dim sr = Math.Min(CDbl(back.Width), Math.Ceiling((ir.Right - d.X) * sx) + 1)
                    Dim sb = Math.Min(CDbl(back.Height), Math.Ceiling((ir.Bottom - d.Y) * sy) + 1)
                    If sr <= sl OrElse sb <= st Then Return
                    ' The widened source bounds are mapped back to client space so this partial
                    ' draw keeps the same scale as the whole image.
                    Dim dl = d.X + CInt(sl / sx), dt_ = d.Y + CInt(st / sy)
                    Dim dr = d.X + CInt(sr / sx), db = d.Y + CInt(sb / sy)
                    ' The widened destination can reach into the bars; clipping to d keeps it on
                    ' the image.
                    g.SetClip(d)   ' clamp to the image bounds
                    g.DrawImage(back, New Rectangle(dl, dt_, dr - dl, db - dt_),
                                CInt(sl), CInt(st), CInt(sr - sl), CInt(sb - st),
                                GraphicsUnit.Pixel, mAttr)
                    g.ResetClip()
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ' --------------- input -> control messages ---------------

    ' action+x+y+wheel -> MOUSEMOVE/DOWN/UP/WHEEL.
    Private Sub SendMouse(action As Byte, pt As Point, wheel As Integer)
        Dim rp As Point = ToRemote(pt)
        Dim p(12) As Byte
        p(0) = action
        Array.Copy(BitConverter.GetBytes(rp.X), 0, p, 1, 4)
        Array.Copy(BitConverter.GetBytes(rp.Y), 0, p, 5, 4)
        Array.Copy(BitConverter.GetBytes(wheel), 0, p, 9, 4)
        mSend(8, p)
    End Sub

    ' Send the move latest-wins (collapses the OS move flood to one send per tick).
    Private Sub FlushMove()
        ' Clearing the flag before sending means a tick without a newer move sends nothing.
        If mPendingMove Then
            mPendingMove = False
            SendMouse(0, mPendingPt, 0)
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not mControl Then Return
        mPendingPt = e.Location
        mPendingMove = True
        ' After an idle period the first move goes out at once. Later moves only overwrite
        ' mPendingPt until the next tick.
        If Not tmrMouse.Enabled Then
            FlushMove()          ' immediate first move
            tmrMouse.Start()     ' then at most one per tick
        End If
    End Sub

    Private Sub tmrMouse_Tick(sender As Object, e As EventArgs) Handles tmrMouse.Tick
        ' A tick with nothing pending stops the timer, so the next move is again sent immediately.
        If mPendingMove Then FlushMove() Else tmrMouse.Stop()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Focus is taken even without control.
        If Not Focused Then Focus()  ' so keyboard input (message filter) routes here
        If Not mControl Then Return
        mPendingPt = e.Location
        mPendingMove = True
        ' Sends a move to the press point even if none was pending.
        FlushMove()  ' ensure the host cursor is at the point before the click
        Select Case e.Button
            Case MouseButtons.Left : SendMouse(1, e.Location, 0)
            Case MouseButtons.Right : SendMouse(3, e.Location, 0)
            Case MouseButtons.Middle : SendMouse(5, e.Location, 0)
        End Select
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not mControl Then Return
        ' Sends only a pending move; the release itself carries e.Location.
        FlushMove()  ' release at the up point, not a stale move
        Select Case e.Button
            Case MouseButtons.Left : SendMouse(2, e.Location, 0)
            Case MouseButtons.Right : SendMouse(4, e.Location, 0)
            Case MouseButtons.Middle : SendMouse(6, e.Location, 0)
        End Select
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If Not mControl Then Return
        ' Wheel args arriving as HandledMouseEventArgs can be marked handled so parents do not
        ' also scroll.
        Dim hm = TryCast(e, System.Windows.Forms.HandledMouseEventArgs)
        If hm IsNot Nothing Then hm.Handled = True  ' stop outer scrollers
        FlushMove()
        ' The delta is forwarded unchanged, commonly plus or minus 120 per notch.
        SendMouse(7, e.Location, e.Delta)
    End Sub

    ' Keyboard: all app messages pass through here; when the view is focused and we are
    ' controlling, forward vk/scan/flags to the host (KEYBD). Consume them so the controls
    ' on this panel never act on our own keys.
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        Select Case m.Msg
            Case 256, 257, 260, 261 ' WM_KEYDOWN / WM_KEYUP / WM_SYSKEYDOWN / WM_SYSKEYUP
                ' Returning False lets the message continue normally when not controlling or when
                ' another control has focus.
                If Not mControl OrElse Not Focused Then Return False
                ' Follows the Win32 keystroke layout: the virtual key is in the low word of
                ' wParam, the scan code in lParam bits 16-23, and the extended-key flag in bit 24.
                Dim vk As Integer = CInt(m.WParam.ToInt64() And &HFFFFL)
                Dim ll As Long = m.LParam.ToInt64()
                Dim scan As Integer = CInt((ll >> 16) And &HFFL)
                Dim isExt As Boolean = ((ll >> 24) And 1L) <> 0
                Dim flags As Byte = 0
                If m.Msg = 257 OrElse m.Msg = 261 Then flags = flags Or &H1 ' KF_KEYUP
                If isExt Then flags = flags Or &H2                          ' KF_EXTENDED
                ' The 5-byte payload is vk as UInt16, scan as UInt16, then flags. A key-up of an
                ' extended key gives flags 3.
                Dim p(4) As Byte
                Array.Copy(BitConverter.GetBytes(CUShort(vk)), 0, p, 0, 2)
                Array.Copy(BitConverter.GetBytes(CUShort(scan)), 0, p, 2, 2)
                p(4) = flags
                mSend(9, p)
                Return True ' consumed - not forwarded to the form/controls
        End Select
        Return False
    End Function

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        ' Arrows, Tab and similar keys count as input here rather than as dialog navigation.
        Return True ' take the keys; the viewer forwards them and should not act locally
    End Function
End Class
End Namespace
