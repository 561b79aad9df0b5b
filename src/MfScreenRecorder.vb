' Captures a fixed screen rectangle, or a rectangle of the same size anchored at the top-left
' corner of a followed window, on a background thread and encodes it to an H.264 file through the
' Media Foundation sink writer. Start creates the worker and blocks until Run has set up Media
' Foundation, the encoder stream and a GDI DIB section, then reports whether that worked. For each
' frame, the screen is copied into the DIB and the pointer is drawn on top. The pixels then go
' into a fresh media buffer and sample, stamped with the active elapsed time. Pause and Resume
' only flip a shared flag that the loop polls, and Stop sets an event that ends the loop,
' finalizes the file and releases the GDI handles, the writer and Media Foundation.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' Демо-записчик экрана на Windows Media Foundation (IMFSinkWriter + H.264),
''' БЕЗ зависимостей (никаких внешних DLL/пакетов): только mfplat.dll и
''' mfreadwrite.dll, которые есть в любой Windows 8+ / Windows Server 2012+.
''' </summary>
Public Class MfScreenRecorder
    Implements IDisposable

#Region "Win32 P/Invoke"

    ''' <summary>
    ''' These calls return HRESULTs, and wherever the code checks one, a negative value counts as
    ''' failure.
    ''' </summary>
    Private Declare Function MFStartup Lib "mfplat.dll" (ByVal version As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function MFShutdown Lib "mfplat.dll" () As Integer
    Private Declare Function MFCreateMediaType Lib "mfplat.dll" (ByRef ppMFType As IMFMediaType) As Integer
    Private Declare Function MFCreateSample Lib "mfplat.dll" (ByRef ppIMFSample As IMFSample) As Integer
    Private Declare Function MFCreateMemoryBuffer Lib "mfplat.dll" (ByVal cbMaxLength As Integer, ByRef ppBuffer As IMFMediaBuffer) As Integer
    ''' <summary>
    ''' Declared Unicode so the output path is passed as a wide string; with no byte stream, the
    ''' writer opens the file named by the path itself.
    ''' </summary>
    Private Declare Unicode Function MFCreateSinkWriterFromURL Lib "mfreadwrite.dll" (ByVal pwszOutputURL As String, ByVal pByteStream As IntPtr, ByVal pAttributes As IntPtr, ByRef ppSinkWriter As IMFSinkWriter) As Integer

    Private Declare Function GetDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    Private Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    Private Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As IntPtr
    Private Declare Function DeleteDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As Boolean
    Private Declare Function SelectObject Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal h As IntPtr) As IntPtr
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal h As IntPtr) As Boolean
    ''' <summary>
    ''' ppvBits receives a pointer to the DIB's pixel memory, which Run later copies straight into
    ''' each media buffer.
    ''' </summary>
    Private Declare Function CreateDIBSection Lib "gdi32.dll" (ByVal hdc As IntPtr, ByRef pbmi As BITMAPINFOHEADER, ByVal iUsage As Integer, ByRef ppvBits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As Integer) As IntPtr
    Private Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDest As IntPtr, ByVal xDest As Integer, ByVal yDest As Integer, ByVal w As Integer, ByVal h As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal rop As Integer) As Boolean

    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef r As RECTAPI) As Boolean
    Private Declare Function GetCursorInfo Lib "user32.dll" (ByRef pci As CURSORINFO) As Boolean
    Private Declare Function GetIconInfo Lib "user32.dll" (ByVal hIcon As IntPtr, ByRef piconinfo As ICONINFO) As Boolean
    Private Declare Function DrawIconEx Lib "user32.dll" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal hIcon As IntPtr, ByVal cx As Integer, ByVal cy As Integer, ByVal istep As Integer, ByVal hbr As IntPtr, ByVal flags As Integer) As Boolean
    ''' <summary>
    ''' Declared under the name RtlMoveMemory; the byte count is passed as a pointer-sized value.
    ''' </summary>
    Private Declare Sub CopyMemory Lib "kernel32.dll" Alias "RtlMoveMemory" (ByVal dest As IntPtr, ByVal src As IntPtr, ByVal count As IntPtr)

    Private Const MF_VERSION As Integer = &H20070
    Private Const SRCCOPY As Integer = &HCC0020
    ''' <summary>
    ''' Combined with SRCCOPY so that BitBlt also captures layered windows.
    ''' </summary>
    Private Const CAPTUREBLT As Integer = &H40000000
    Private Const CURSOR_SHOWING As Integer = &H1
    Private Const DI_NORMAL As Integer = &H3

#End Region

#Region "COM structs/guids"

    ''' <summary>
    ''' Sequential layouts mirror the Win32 structures field for field, because these are passed by
    ''' reference to native calls.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure BITMAPINFOHEADER
        Public biSize, biWidth, biHeight As Integer
        Public biPlanes, biBitCount As Short
        Public biCompression, biSizeImage, biXPelsPerMeter, biYPelsPerMeter, biClrUsed, biClrImportant As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RECTAPI
        Public Left, Top, Right, Bottom As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINTAPI
        Public X, Y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure CURSORINFO
        ''' <summary>
        ''' cbSize must hold the structure's size before GetCursorInfo is called, as DrawCursor sets
        ''' it.
        ''' </summary>
        Public cbSize, flags As Integer
        Public hCursor As IntPtr
        Public ptScreenPos As POINTAPI
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure ICONINFO
        ''' <summary>
        ''' A VB Boolean in a structure marshals as a 4-byte Win32 BOOL, keeping the following
        ''' fields at their native offsets.
        ''' </summary>
        Public fIcon As Boolean
        Public xHotspot, yHotspot As Integer
        Public hbmMask, hbmColor As IntPtr
    End Structure

    ''' <summary>
    ''' Attribute keys and format identifiers passed to SetGUID, SetUINT32 and SetUINT64 when
    ''' building the two media types.
    ''' </summary>
    Private Shared MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
    Private Shared MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
    Private Shared MF_MT_AVG_BITRATE As New Guid("20332624-fb0d-4d9e-bd0d-cbf6786c102e")
    Private Shared MF_MT_INTERLACE_MODE As New Guid("e2724bb8-e676-4806-b4b2-a8d6efb44ccd")
    Private Shared MF_MT_FRAME_SIZE As New Guid("1652c33d-d6b2-4012-b834-72030849a37d")
    Private Shared MF_MT_FRAME_RATE As New Guid("c459a2e8-3d2c-4e44-b132-fee5156c7bb0")
    Private Shared MF_MT_PIXEL_ASPECT_RATIO As New Guid("c6376a1e-8d0a-4027-be45-6d9a0ad39bb6")
    Private Shared MF_MT_DEFAULT_STRIDE As New Guid("644b4e48-1e02-4516-b0eb-c01ca9d49ac6")
    Private Shared MF_MT_MPEG2_PROFILE As New Guid("ad76a80b-2d5c-4e0b-b375-64e520137036")
    Private Shared MFMediaType_Video As New Guid("73646976-0000-0010-8000-00AA00389B71")
    Private Shared MFVideoFormat_H264 As New Guid("34363248-0000-0010-8000-00AA00389B71")
    Private Shared MFVideoFormat_RGB32 As New Guid("00000016-0000-0010-8000-00AA00389B71")

#End Region

#Region "COM interface declarations"

    ''' <summary>
    ''' Placeholder Subs hold vtable slots in declaration order so the few methods actually called
    ''' land on the right slots; removing or reordering any line would shift every later method onto
    ''' the wrong native function. PreserveSig methods return the raw HRESULT instead of throwing.
    ''' </summary>
    <ComImport, Guid("2cd2d921-c447-44a7-a13c-4adabfc247e3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IMFAttributes
        Sub GetItem()
        Sub GetItemType()
        Sub CompareItem()
        Sub Compare()
        Sub GetUINT32()
        Sub GetUINT64()
        Sub GetDouble()
        Sub GetGUID()
        Sub GetStringLength()
        Sub GetString()
        Sub GetAllocatedString()
        Sub GetBlobSize()
        Sub GetBlob()
        Sub GetAllocatedBlob()
        Sub GetUnknown()
        Sub SetItem()
        Sub DeleteItem()
        Sub DeleteAllItems()
        <PreserveSig> Function SetUINT32(<[In]> ByRef guidKey As Guid, ByVal unValue As Integer) As Integer
        <PreserveSig> Function SetUINT64(<[In]> ByRef guidKey As Guid, ByVal unValue As Long) As Integer
        Sub SetDouble()
        <PreserveSig> Function SetGUID(<[In]> ByRef guidKey As Guid, <[In]> ByRef guidValue As Guid) As Integer
        Sub SetString()
        Sub SetBlob()
        Sub SetUnknown()
        Sub LockStore()
        Sub UnlockStore()
        Sub GetCount()
        Sub GetItemByIndex()
        Sub CopyAllItems()
    End Interface

    <ComImport, Guid("045FA593-8799-42b8-BC8D-8968C6453507"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IMFMediaBuffer
        <PreserveSig> Function Lock(ByRef ppbBuffer As IntPtr, ByRef pcbMaxLength As Integer, ByRef pcbCurrentLength As Integer) As Integer
        <PreserveSig> Function Unlock() As Integer
        Sub GetCurrentLength()
        <PreserveSig> Function SetCurrentLength(ByVal cbCurrentLength As Integer) As Integer
        Sub GetMaxLength()
    End Interface

    ''' <summary>
    ''' A ComImport interface does not inherit the slots of the interface it extends, so the
    ''' attribute methods are repeated before the media-type methods.
    ''' </summary>
    <ComImport, Guid("44ae0fa8-ea31-4109-8d2e-4cae4997c555"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IMFMediaType
        Sub GetItem()
        Sub GetItemType()
        Sub CompareItem()
        Sub Compare()
        Sub GetUINT32()
        Sub GetUINT64()
        Sub GetDouble()
        Sub GetGUID()
        Sub GetStringLength()
        Sub GetString()
        Sub GetAllocatedString()
        Sub GetBlobSize()
        Sub GetBlob()
        Sub GetAllocatedBlob()
        Sub GetUnknown()
        Sub SetItem()
        Sub DeleteItem()
        Sub DeleteAllItems()
        <PreserveSig> Function SetUINT32(<[In]> ByRef guidKey As Guid, ByVal unValue As Integer) As Integer
        <PreserveSig> Function SetUINT64(<[In]> ByRef guidKey As Guid, ByVal unValue As Long) As Integer
        Sub SetDouble()
        <PreserveSig> Function SetGUID(<[In]> ByRef guidKey As Guid, <[In]> ByRef guidValue As Guid) As Integer
        Sub SetString()
        Sub SetBlob()
        Sub SetUnknown()
        Sub LockStore()
        Sub UnlockStore()
        Sub GetCount()
        Sub GetItemByIndex()
        Sub CopyAllItems()
        Sub GetMajorType()
        Sub IsCompressedFormat()
        Sub IsEqual()
        Sub GetRepresentation()
        Sub FreeRepresentation()
    End Interface

    ''' <summary>
    ''' Same layout rule: the attribute slots come first, then the sample's own methods, of which
    ''' only the time, duration and AddBuffer entries are called.
    ''' </summary>
    <ComImport, Guid("c40a00f2-b93a-4d80-ae8c-5a1c634f58e4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IMFSample
        Sub GetItem()
        Sub GetItemType()
        Sub CompareItem()
        Sub Compare()
        Sub GetUINT32()
        Sub GetUINT64()
        Sub GetDouble()
        Sub GetGUID()
        Sub GetStringLength()
        Sub GetString()
        Sub GetAllocatedString()
        Sub GetBlobSize()
        Sub GetBlob()
        Sub GetAllocatedBlob()
        Sub GetUnknown()
        Sub SetItem()
        Sub DeleteItem()
        Sub DeleteAllItems()
        Sub SetUINT32()
        Sub SetUINT64()
        Sub SetDouble()
        Sub SetGUID()
        Sub SetString()
        Sub SetBlob()
        Sub SetUnknown()
        Sub LockStore()
        Sub UnlockStore()
        Sub GetCount()
        Sub GetItemByIndex()
        Sub CopyAllItems()
        Sub GetSampleFlags()
        Sub SetSampleFlags()
        Sub GetSampleTime()
        <PreserveSig> Function SetSampleTime(ByVal hnsSampleTime As Long) As Integer
        Sub GetSampleDuration()
        <PreserveSig> Function SetSampleDuration(ByVal hnsSampleDuration As Long) As Integer
        Sub GetBufferCount()
        Sub GetBufferByIndex()
        Sub ConvertToContiguousBuffer()
        <PreserveSig> Function AddBuffer(ByVal pBuffer As IMFMediaBuffer) As Integer
        Sub RemoveBufferByIndex()
        Sub RemoveAllBuffers()
        Sub GetTotalLength()
        Sub CopyToBuffer()
    End Interface

    <ComImport, Guid("3137f1cd-fe5e-4805-a5d8-fb477448cb3d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IMFSinkWriter
        <PreserveSig> Function AddStream(ByVal pTargetMediaType As IMFMediaType, ByRef pdwStreamIndex As Integer) As Integer
        <PreserveSig> Function SetInputMediaType(ByVal dwStreamIndex As Integer, ByVal pInputMediaType As IMFMediaType, ByVal pEncodingParameters As IntPtr) As Integer
        <PreserveSig> Function BeginWriting() As Integer
        <PreserveSig> Function WriteSample(ByVal dwStreamIndex As Integer, ByVal pSample As IMFSample) As Integer
        Sub SendStreamTick()
        Sub PlaceMarker()
        Sub NotifyEndOfSegment()
        Sub Flush()
        ''' <summary>
        ''' The trailing underscore avoids a clash with Object.Finalize; only its slot position ties
        ''' it to the native method.
        ''' </summary>
        <PreserveSig> Function Finalize_() As Integer
        Sub GetServiceForStream()
        Sub GetStatistics()
    End Interface

#End Region

    ''' <summary>
    ''' Width and height are even after the constructor; Run uses them for the encoder frame size
    ''' and the DIB, even when FollowWindow moves the origin.
    ''' </summary>
    Private ReadOnly CaptureArea As Rectangle
    Private ReadOnly OutputFile As String
    Private ReadOnly FrameRate As Integer
    Private ReadOnly StopSignal As New ManualResetEvent(False)
    Private Worker As Threading.Thread
    ''' <summary>
    ''' Run signals this once setup succeeds, or in its Finally block on failure, so Start does not
    ''' wait out the full timeout after a failed setup.
    ''' </summary>
    Private Started As New ManualResetEvent(False)
    Private StartOk As Boolean

    ''' <summary>
    ''' 1 while paused, 0 otherwise; written with Interlocked from the caller's thread and read with
    ''' Volatile by the worker once per loop pass.
    ''' </summary>
    Private PauseFlag As Integer

    ''' <summary>
    ''' When non-zero, each frame takes its origin from this window's top-left corner; the captured
    ''' size stays CaptureArea's.
    ''' </summary>
    Public Property FollowWindow As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Takes effect at the worker's next loop pass; no frames are captured or written while the
    ''' flag is set.
    ''' </summary>
    Public Sub Pause()
        Threading.Interlocked.Exchange(PauseFlag, 1)
    End Sub

    Public Sub [Resume]()
        Threading.Interlocked.Exchange(PauseFlag, 0)
    End Sub

    Public ReadOnly Property IsPaused As Boolean
        Get
            Return Threading.Volatile.Read(PauseFlag) = 1
        End Get
    End Property

    Public Sub New(area As Rectangle, outFile As String, Optional fps As Integer = 12)
        ' And Not 1 clears the lowest bit, rounding each dimension down to an even number, so 1001
        ' by 767 becomes 1000 by 766; X and Y are kept.
        Me.CaptureArea = New Rectangle(area.X, area.Y, area.Width And Not 1, area.Height And Not 1)
        Me.OutputFile = outFile
        ' Clamps the rate to 5 through 30 frames per second, so 60 becomes 30 and 2 becomes 5.
        Me.FrameRate = Math.Max(5, Math.Min(30, fps))
    End Sub

    Public Function Start() As Boolean
        Worker = New Threading.Thread(AddressOf Run) With {
            .IsBackground = True,
            .Name = "DemoMfRecorder"
        }
        ' The worker creates and uses the Media Foundation objects itself, in the multithreaded
        ' apartment.
        Worker.SetApartmentState(Threading.ApartmentState.MTA)
        Worker.Start()
        ' Waits at most five seconds; if setup has not finished by then, the result is whatever
        ' StartOk holds at that moment while the worker carries on.
        Started.WaitOne(5000)
        Return StartOk
    End Function

    Public Sub [Stop]()
        StopSignal.Set()
        ' Setting the event wakes either wait in the loop; the join gives the writer up to 15
        ' seconds to finalize the file.
        If Worker IsNot Nothing Then Worker.Join(15000)
    End Sub

    Private Sub Run()
        Dim w = CaptureArea.Width
        Dim h = CaptureArea.Height
        Dim stride = w * 4
        Dim frameSize = stride * h
        Dim writer As IMFSinkWriter = Nothing
        Dim streamIndex As Integer
        Dim inMf As Boolean
        Dim screenDC As IntPtr
        Dim memDC As IntPtr
        Dim dib As IntPtr
        Dim oldBmp As IntPtr
        Dim pixelPtr As IntPtr

        Try
            ' inMf is set only after MFStartup succeeds, so Finally calls MFShutdown only to
            ' balance a successful startup.
            If MFStartup(MF_VERSION, 0) < 0 Then Throw New Exception("MFStartup")
            inMf = True
            If MFCreateSinkWriterFromURL(OutputFile, IntPtr.Zero, IntPtr.Zero, writer) < 0 OrElse writer Is Nothing Then Throw New Exception("SinkWriter")

            Dim outType As IMFMediaType = Nothing
            MFCreateMediaType(outType)
            outType.SetGUID(MF_MT_MAJOR_TYPE, MFMediaType_Video)
            outType.SetGUID(MF_MT_SUBTYPE, MFVideoFormat_H264)
            ' Bitrate is pixels per second divided by 20, clamped to 800,000 through 4,000,000.
            ' For example, 1920×1080 at 30 fps gives 3,110,400, while 1280×720 at 12 fps gives
            ' 552,960 and is raised to 800,000.
            outType.SetUINT32(MF_MT_AVG_BITRATE, CInt(Math.Min(4000000L, Math.Max(800000L, CLng(w) * CLng(h) * CLng(FrameRate) \ 20L))))
            outType.SetUINT32(MF_MT_INTERLACE_MODE, 2)
            ' Frame size packs the width into the high 32 bits and the height into the low 32,
            ' e.g. (1280 << 32) Or 720; frame rate and aspect ratio are packed the same way as
            ' numerator over denominator, here FrameRate/1 and 1/1.
            outType.SetUINT64(MF_MT_FRAME_SIZE, (CLng(w) << 32) Or h)
            outType.SetUINT64(MF_MT_FRAME_RATE, (CLng(FrameRate) << 32) Or 1)
            outType.SetUINT64(MF_MT_PIXEL_ASPECT_RATIO, (CLng(1) << 32) Or 1)
            outType.SetUINT32(MF_MT_MPEG2_PROFILE, 77)
            If writer.AddStream(outType, streamIndex) < 0 Then Throw New Exception("AddStream")

            ' The input type describes the uncompressed 32-bit RGB frames handed to WriteSample;
            ' its size, rate and stride match the DIB so the writer can encode them into the H.264
            ' stream added above.
            Dim inType As IMFMediaType = Nothing
            MFCreateMediaType(inType)
            inType.SetGUID(MF_MT_MAJOR_TYPE, MFMediaType_Video)
            inType.SetGUID(MF_MT_SUBTYPE, MFVideoFormat_RGB32)
            inType.SetUINT32(MF_MT_INTERLACE_MODE, 2)
            ' A positive stride of w*4 bytes means rows are stored top row first, matching the
            ' top-down DIB created below.
            inType.SetUINT32(MF_MT_DEFAULT_STRIDE, stride)
            inType.SetUINT64(MF_MT_FRAME_SIZE, (CLng(w) << 32) Or h)
            inType.SetUINT64(MF_MT_FRAME_RATE, (CLng(FrameRate) << 32) Or 1)
            inType.SetUINT64(MF_MT_PIXEL_ASPECT_RATIO, (CLng(1) << 32) Or 1)
            If writer.SetInputMediaType(streamIndex, inType, IntPtr.Zero) < 0 Then Throw New Exception("SetInputMediaType")

            If writer.BeginWriting() < 0 Then Throw New Exception("BeginWriting")

            ' The whole-screen DC is the BitBlt source for every frame; memDC holds the DIB that
            ' receives it.
            screenDC = GetDC(IntPtr.Zero)
            memDC = CreateCompatibleDC(screenDC)
            Dim bi As BITMAPINFOHEADER = Nothing
            bi.biSize = Marshal.SizeOf(GetType(BITMAPINFOHEADER))
            bi.biWidth = w
            ' A negative height makes the DIB top-down, so pixelPtr points at the first row and
            ' the memory can be copied unchanged into each buffer.
            bi.biHeight = -h
            bi.biPlanes = 1
            bi.biBitCount = 32
            dib = CreateDIBSection(memDC, bi, 0, pixelPtr, IntPtr.Zero, 0)
            If dib = IntPtr.Zero OrElse pixelPtr = IntPtr.Zero Then Throw New Exception("DIB")
            ' The original bitmap is kept so Finally can reselect it before deleting the DIB,
            ' because a bitmap selected into a DC cannot be deleted.
            oldBmp = SelectObject(memDC, dib)

            ' Only now, with the writer ready and the DIB selected, does Start see True.
            StartOk = True
            Started.Set()

            Dim sw = Stopwatch.StartNew()
            ' Duration in 100-nanosecond units: at 12 fps, 10,000,000 \ 12 = 833,333.
            Dim frameDuration = 10000000L \ FrameRate
            Dim frameIndex = 0L
            Dim pausedAccum = 0L
            Dim pauseStartTicks = -1L

            While True
                ' While paused, the first pass records when the pause began, then the loop polls
                ' every 50 ms for Stop without capturing or writing anything.
                If Threading.Volatile.Read(PauseFlag) = 1 Then
                    If pauseStartTicks < 0 Then pauseStartTicks = sw.ElapsedTicks
                    If StopSignal.WaitOne(50) Then
                        Exit While
                    End If
                    Continue While
                End If
                ' On the first pass after Resume, the paused span is added to pausedAccum so
                ' timestamps and pacing continue where they left off instead of jumping by the
                ' pause length.
                If pauseStartTicks >= 0 Then
                    pausedAccum += (sw.ElapsedTicks - pauseStartTicks)
                    pauseStartTicks = -1
                End If

                Dim originX = CaptureArea.X
                Dim originY = CaptureArea.Y
                ' If GetWindowRect fails, this frame falls back to CaptureArea's origin.
                If FollowWindow <> IntPtr.Zero Then
                    Dim rc As RECTAPI
                    If GetWindowRect(FollowWindow, rc) Then
                        originX = rc.Left
                        originY = rc.Top
                    End If
                End If

                ' Copies w by h pixels from the screen at the chosen origin into the DIB, then
                ' draws the pointer over them in DIB coordinates.
                BitBlt(memDC, 0, 0, w, h, screenDC, originX, originY, SRCCOPY Or CAPTUREBLT)
                DrawCursor(memDC, originX, originY)

                Dim buf As IMFMediaBuffer = Nothing
                Dim sample As IMFSample = Nothing
                ' A new buffer and sample are made for each frame; if any step fails, this frame
                ' is simply not written and the loop goes on.
                If MFCreateMemoryBuffer(frameSize, buf) >= 0 AndAlso buf IsNot Nothing Then
                    Dim pData As IntPtr
                    Dim maxL As Integer
                    Dim curL As Integer
                    If buf.Lock(pData, maxL, curL) >= 0 Then
                        ' Copies the whole frame, frameSize = w*4*h bytes, e.g. 3,686,400 for
                        ' 1280×720; SetCurrentLength then marks those bytes as valid.
                        CopyMemory(pData, pixelPtr, CType(frameSize, IntPtr))
                        buf.Unlock()
                        buf.SetCurrentLength(frameSize)
                        If MFCreateSample(sample) >= 0 AndAlso sample IsNot Nothing Then
                            sample.AddBuffer(buf)
                            ' The timestamp is active elapsed time, meaning ticks minus paused
                            ' ticks, turned into 100 ns units by multiplying by 10,000,000 and
                            ' dividing by the Stopwatch frequency, so a pause leaves no gap in the
                            ' video.
                            Dim t100ns = (sw.ElapsedTicks - pausedAccum) * 10000000L \ Stopwatch.Frequency
                            sample.SetSampleTime(t100ns)
                            sample.SetSampleDuration(frameDuration)
                            writer.WriteSample(streamIndex, sample)
                        End If
                    End If
                End If
                ' Releasing the runtime wrappers right after the write drops this thread's
                ' references at once instead of at garbage collection.
                If sample IsNot Nothing Then Marshal.ReleaseComObject(sample)
                If buf IsNot Nothing Then Marshal.ReleaseComObject(buf)

                frameIndex += 1
                ' Frame N is due at N*1000/FrameRate ms of active time. At 12 fps frame 3 is due
                ' at 250 ms, so with 230 ms elapsed the wait is 20 ms. When the loop is behind,
                ' the wait is 1 ms, so Stop is still checked.
                Dim targetMs = frameIndex * 1000L \ FrameRate
                ' Despite the name, this is active elapsed time in milliseconds, with paused time
                ' removed.
                Dim pausedMs = (sw.ElapsedTicks - pausedAccum) * 1000L \ Stopwatch.Frequency
                Dim waitMs = CInt(Math.Max(1, targetMs - pausedMs))
                If StopSignal.WaitOne(waitMs) Then Exit While
            End While

            ' Reached only when the loop ends through StopSignal; if an exception occurs, the file
            ' is not finalized.
            writer.Finalize_()
        Catch ex As Exception
            ' Any failure, during setup or during recording, leaves StartOk False and falls
            ' through to cleanup.
            StartOk = False
        Finally
            ' Set here too so a failed setup releases Start at once.
            Started.Set()
            ' Cleanup runs in reverse order of creation, and each step is guarded so a partial
            ' setup releases only what was made.
            If oldBmp <> IntPtr.Zero Then SelectObject(memDC, oldBmp)
            If dib <> IntPtr.Zero Then DeleteObject(dib)
            If memDC <> IntPtr.Zero Then DeleteDC(memDC)
            If screenDC <> IntPtr.Zero Then ReleaseDC(IntPtr.Zero, screenDC)
            If writer IsNot Nothing Then
                Try
                    Marshal.ReleaseComObject(writer)
                Catch ex As Exception
                End Try
            End If
            If inMf Then MFShutdown()
        End Try
    End Sub

    ''' <summary>
    ''' Draws the current pointer into the frame DC, converting its screen position into frame
    ''' coordinates; exceptions are swallowed so pointer drawing cannot end the recording.
    ''' </summary>
    Private Sub DrawCursor(hdc As IntPtr, originX As Integer, originY As Integer)
        Try
            Dim ci As New CURSORINFO
            ci.cbSize = Marshal.SizeOf(GetType(CURSORINFO))
            If Not GetCursorInfo(ci) Then Return
            ' A hidden pointer is not drawn.
            If (ci.flags And CURSOR_SHOWING) = 0 Then Return
            Dim hotX = 0
            Dim hotY = 0
            Dim ii As New ICONINFO
            ' GetIconInfo creates mask and colour bitmaps that belong to the caller, so they are
            ' deleted as soon as the hotspot has been read.
            If GetIconInfo(ci.hCursor, ii) Then
                hotX = ii.xHotspot
                hotY = ii.yHotspot
                If ii.hbmMask <> IntPtr.Zero Then DeleteObject(ii.hbmMask)
                If ii.hbmColor <> IntPtr.Zero Then DeleteObject(ii.hbmColor)
            End If
            ' Subtracting the hotspot puts the pointer's active point on its screen position: a
            ' pointer at screen (500,300) with origin (100,50) and hotspot (8,8) is drawn at
            ' (392,242).
            DrawIconEx(hdc, ci.ptScreenPos.X - originX - hotX, ci.ptScreenPos.Y - originY - hotY, ci.hCursor, 0, 0, 0, IntPtr.Zero, DI_NORMAL)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Exceptions from Stop are ignored so Dispose still reaches the check below.
            [Stop]()
        Catch ex As Exception
        End Try

        ' The events are disposed only when no worker is still running, because a live worker
        ' still waits on StopSignal and sets Started.
        If Worker Is Nothing OrElse Not Worker.IsAlive Then
            StopSignal.Dispose()
            Started.Dispose()
        End If
    End Sub
End Class
