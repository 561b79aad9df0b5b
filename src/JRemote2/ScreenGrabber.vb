' Screen capture for the JRemote2 sides: ScreenGrabber copies one desktop rectangle into an
' unmanaged 32-bit buffer that TileEncoder diffs; MonitorInfo describes one display and packs the
' monitor list into frame 5; MonitorList lists the displays; Native holds the buffer compare and
' copy that TileEncoder uses, written in managed code.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace JRemote2

    Friend NotInheritable Class ScreenGrabber
        Implements IDisposable

        Public ReadOnly Bounds As Rectangle
        Public ReadOnly Width As Integer
        Public ReadOnly Height As Integer
        Public ReadOnly Stride As Integer
        Public ReadOnly Bits As IntPtr
        Private ReadOnly mBmp As Bitmap
        Private mFreed As Integer

        Public Sub New(bounds As Rectangle)
            Me.Bounds = bounds
            Width = bounds.Width
            Height = bounds.Height
            Stride = Width * 4
            Bits = Marshal.AllocHGlobal(Stride * Height)
            mBmp = New Bitmap(Width, Height, PixelFormat.Format32bppRgb)
        End Sub

        ' Copies the screen rectangle into Bits; False when the desktop cannot be read.
        Public Function Grab() As Boolean
            Try
                Using g = Graphics.FromImage(mBmp)
                    g.CopyFromScreen(Bounds.Location, Point.Empty, Bounds.Size)
                End Using
                Dim d = mBmp.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppRgb)
                Try
                    For y = 0 To Height - 1
                        Native.CopyMemory(Bits + y * Stride, d.Scan0 + y * d.Stride, New UIntPtr(CUInt(Stride)))
                    Next
                Finally
                    mBmp.UnlockBits(d)
                End Try
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Threading.Interlocked.Exchange(mFreed, 1) <> 0 Then Return
            Marshal.FreeHGlobal(Bits)
            mBmp.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class Native
        Public Shared Function memcmp(a As IntPtr, b As IntPtr, count As UIntPtr) As Integer
            Dim n = CInt(count.ToUInt32())
            Dim i = 0
            While i + 8 <= n
                If Marshal.ReadInt64(a, i) <> Marshal.ReadInt64(b, i) Then Exit While
                i += 8
            End While
            While i < n
                Dim d = CInt(Marshal.ReadByte(a, i)) - Marshal.ReadByte(b, i)
                If d <> 0 Then Return d
                i += 1
            End While
            Return 0
        End Function

        Public Shared Sub CopyMemory(dest As IntPtr, src As IntPtr, count As UIntPtr)
            Dim buf = New Byte(CInt(count.ToUInt32()) - 1) {}
            Marshal.Copy(src, buf, 0, buf.Length)
            Marshal.Copy(buf, 0, dest, buf.Length)
        End Sub
    End Class

    Public NotInheritable Class MonitorInfo
        Public Property Index As Integer
        Public Property Bounds As Rectangle
        Public Property Primary As Boolean
        Public Property DeviceName As String = ""
        ' Dots per inch of the screen, 0 when not read.
        Public Property Dpi As Integer

        ' One-based number shown to the user.
        Public ReadOnly Property Number As Integer
            Get
                Return Index + 1
            End Get
        End Property

        ' [i32 selected][i32 n] then n × [i32 x, y, w, h][u8 primary][name (BinaryWriter string)]
        Public Shared Function Pack(list As List(Of MonitorInfo), selected As Integer) As Byte()
            Using ms As New IO.MemoryStream(), bw As New IO.BinaryWriter(ms)
                bw.Write(selected)
                bw.Write(list.Count)
                For Each m In list
                    bw.Write(m.Bounds.X) : bw.Write(m.Bounds.Y) : bw.Write(m.Bounds.Width) : bw.Write(m.Bounds.Height)
                    bw.Write(m.Primary)
                    bw.Write(If(m.DeviceName, ""))
                Next
                bw.Flush()
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function Unpack(p As Byte(), ByRef selected As Integer, ByRef list As List(Of MonitorInfo)) As Boolean
            Try
                Using br As New IO.BinaryReader(New IO.MemoryStream(p))
                    selected = br.ReadInt32()
                    Dim n = br.ReadInt32()
                    If n < 0 OrElse n > 64 Then Return False
                    Dim l As New List(Of MonitorInfo)()
                    For i = 0 To n - 1
                        Dim r As New Rectangle(br.ReadInt32(), br.ReadInt32(), br.ReadInt32(), br.ReadInt32())
                        l.Add(New MonitorInfo() With {.Index = i, .Bounds = r, .Primary = br.ReadBoolean(), .DeviceName = br.ReadString()})
                    Next
                    list = l
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Shared Function UnionOf(list As List(Of MonitorInfo)) As Rectangle
            Dim u = Rectangle.Empty
            If list Is Nothing Then Return u
            For Each m In list
                u = If(u.IsEmpty, m.Bounds, Rectangle.Union(u, m.Bounds))
            Next
            Return u
        End Function
    End Class

    Friend NotInheritable Class MonitorList
        ' Per-thread DPI awareness is a Windows call; with managed code only, the screens are
        ' read in the coordinates that WinForms reports.
        Public Shared Sub MakeThreadDpiAware()
        End Sub

        Public Shared Function GetMonitors(Optional withDpi As Boolean = False) As List(Of MonitorInfo)
            Dim l As New List(Of MonitorInfo)()
            Dim dpi = 0
            If withDpi Then
                Using g = Graphics.FromHwnd(IntPtr.Zero)
                    dpi = CInt(g.DpiX)
                End Using
            End If
            Dim all = Screen.AllScreens
            For i = 0 To all.Length - 1
                l.Add(New MonitorInfo() With {.Index = i, .Bounds = all(i).Bounds, .Primary = all(i).Primary, .DeviceName = all(i).DeviceName, .Dpi = dpi})
            Next
            Return l
        End Function
    End Class

End Namespace
