' Holds the viewer's copy of the remote screen and its monitor list, both guarded by the public
' Lock that ShareView also takes when painting. SetSize creates the back buffer, or keeps it when
' the size is unchanged, and announces a full redraw. ApplyTiles decodes a packed tile payload,
' draws each tile into the buffer, and reports the union of the tile rectangles through Changed.
' Until SetSize has created a buffer, tiles are parsed but not drawn.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace JRemote2
''' <summary>
''' The viewer-side mirror of the shared surface: a single retained back-buffer.
''' Each ApplyTiles() raises Changed with the union of the rectangles the
''' incoming patch dirties. The owner draws the back-buffer in whatever way suits.
''' </summary>
Friend NotInheritable Class ShareSurface
    Implements IDisposable

    ''' <summary>
    ''' Public so readers of Back can hold it while drawing.
    ''' </summary>
    Public ReadOnly Lock As New Object
    Private mBack As Bitmap
    ''' <summary>
    ''' Created and disposed together with mBack.
    ''' </summary>
    Private mBackG As Graphics

    ' Fires (image coords) whenever pixels change; Empty = full redraw.
    Public Event Changed(r As Rectangle)
    Private mMonitors As New List(Of MonitorInfo)
    ''' <summary>
    ''' -1 means no selection.
    ''' </summary>
    Private mSelected As Integer = -1

    ' Raised (on the calling thread) when the monitor list or selection changes.
    Public Event MonitorsChanged()

    Public ReadOnly Property Monitors As List(Of MonitorInfo)
        Get
            SyncLock Lock
                ' Returns a copy, so callers can iterate it without holding Lock.
                Return New List(Of MonitorInfo)(mMonitors)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property SelectedMonitor As Integer
        Get
            Return mSelected
        End Get
    End Property

    ''' <summary>
    ''' A null list becomes empty, and an out-of-range selection becomes -1. The event is raised
    ''' after the lock is released.
    ''' </summary>
    Public Sub SetMonitors(ByVal list As List(Of MonitorInfo), ByVal selected As Integer)
        SyncLock Lock
            mMonitors = If(list, New List(Of MonitorInfo)())
            mSelected = If(selected >= 0 AndAlso selected < mMonitors.Count, selected, -1)
        End SyncLock
        RaiseEvent MonitorsChanged()
    End Sub

    ''' <summary>
    ''' Callers must hold Lock while using the bitmap, since SetSize may dispose it.
    ''' </summary>
    Public ReadOnly Property Back As Bitmap
        Get
            Return mBack
        End Get
    End Property

    ''' <summary>
    ''' Allocate the image back-buffer; keeps the existing one if the size is
    ''' unchanged. Sizes outside [1, 16384] are ignored.
    ''' </summary>
    Public Sub SetSize(w As Integer, h As Integer)
        ' Changed(Empty) is raised even when the size was unchanged, forcing a full repaint.
        ' SourceCopy makes tiles replace pixels instead of blending with them.
        If w <= 0 OrElse h <= 0 OrElse w > 16384 OrElse h > 16384 Then Return
        SyncLock Lock
            If mBack Is Nothing OrElse mBack.Width <> w OrElse mBack.Height <> h Then
                If mBackG IsNot Nothing Then mBackG.Dispose()
                If mBack IsNot Nothing Then mBack.Dispose()
                mBack = New Bitmap(w, h, PixelFormat.Format32bppRgb)
                mBackG = Graphics.FromImage(mBack)
                mBackG.CompositingMode = CompositingMode.SourceCopy
                mBackG.InterpolationMode = InterpolationMode.NearestNeighbor
                mBackG.Clear(Color.Black)
            End If
        End SyncLock
        RaiseEvent Changed(Rectangle.Empty)
    End Sub

    ''' <summary>
    ''' Parse and composite the tile patches of a TILES payload into the
    ''' back-buffer, and raise Changed for the union of their rectangles
    ''' (or nothing if no tile was read -> no redraw). Layout: FRM(4) CNT(2)
    ''' then CNT x [X Y W H enc len data]. enc=3 carries a FLAT color tile.
    ''' </summary>
    Public Sub ApplyTiles(p As Byte())
        ' The first 4 bytes are not read here; the count is at offset 4. Each tile has a 13-byte
        ' header: X, Y, W, H as UInt16, an enc byte, and the length as Int32. A payload with one
        ' tile is therefore 6+13+len bytes. A truncated header or body ends the loop, and tiles
        ' already drawn are still reported.
        If p Is Nothing OrElse p.Length < 6 Then Return
        Dim cnt As UShort = BitConverter.ToUInt16(p, 4)
        Dim off = 6
        Dim dirty As Rectangle = Rectangle.Empty
        For n = 0 To cnt - 1
            If off + 13 > p.Length Then Exit For
            Dim tx As Integer = BitConverter.ToUInt16(p, off)
            Dim ty As Integer = BitConverter.ToUInt16(p, off + 2)
            Dim tw As Integer = BitConverter.ToUInt16(p, off + 4)
            Dim th As Integer = BitConverter.ToUInt16(p, off + 6)
            Dim enc As Byte = p(off + 8)
            Dim dlen As Integer = BitConverter.ToInt32(p, off + 9)
            off += 13
            If dlen < 0 OrElse off + dlen > p.Length Then Exit For
            Dim r As New Rectangle(tx, ty, tw, th)
            Try
                If enc = 3 Then  ' flat-color tile: RGB in the 4 bytes at off, drawn opaque
                    ' The Int32 colour is taken as ARGB and then forced opaque.
                    Dim col As System.Drawing.Color = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(BitConverter.ToInt32(p, off)))
                    SyncLock Lock
                        If mBackG IsNot Nothing Then
                            Using br As New SolidBrush(col)
                                mBackG.FillRectangle(br, r)
                            End Using
                        End If
                    End SyncLock
                Else             ' any other: encoded image bytes at off
                    ' Decoding runs outside the lock; only the draw into the buffer holds it, so
                    ' painting is not blocked while a tile decodes.
                    Using ms As New MemoryStream(p, off, dlen, False)
                        Using img As Image = Image.FromStream(ms, False, False)
                            SyncLock Lock
                                If mBackG IsNot Nothing Then mBackG.DrawImage(img, r,
                        0, 0, tw, th, GraphicsUnit.Pixel)
                            End SyncLock
                        End Using
                    End Using
                End If
            Catch ex As Exception
            End Try
            ' A tile that throws is still skipped by its length and still counted in the dirty
            ' union.
            off += dlen
            dirty = If(dirty.IsEmpty, r, Rectangle.Union(dirty, r))
        Next
        If Not dirty.IsEmpty Then
            RaiseEvent Changed(dirty)
        End If
    End Sub

    ''' <summary>
    ''' After this, Back returns Nothing and ApplyTiles draws nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Lock
            If mBackG IsNot Nothing Then mBackG.Dispose()
            If mBack IsNot Nothing Then mBack.Dispose()
            mBackG = Nothing : mBack = Nothing
        End SyncLock
    End Sub

End Class
End Namespace
