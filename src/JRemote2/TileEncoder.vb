' Turns each captured 32-bit screen buffer into a compact binary frame, and shows incoming
' annotation shapes in a click-through window. TileEncoder keeps an unmanaged copy of the
' last-sent pixels and diffs every tile against it. It then writes fill commands for single-colour
' tiles and JPEG commands for merged same-row runs. On frames where nothing changed, it re-sends
' settled lossy tiles as JPEG 90 or PNG within a byte budget. DrawShape packs, unpacks and paints
' one shape. DrawOverlay owns an STA thread whose form redraws all kept shapes into one bitmap
' sized to their bounding box and pushes it with UpdateLayeredWindow.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace JRemote2
    ''' <summary>
    ''' Frame encoder: tiles the frame, diffs each tile against the previously sent frame, emits
    ''' only the changed tiles. Same-row runs of changed tiles merge into one image command to cut
    ''' per-command overhead; single-colour tiles go as a small fill command.
    '''
    ''' Frame format:
    '''   [u32 frameId][u16 n][n × {u16 x,u16 y,u16 w,u16 h,u8 fmt,u32 len,b}]
    '''   count is backfilled (streamed, memory-bounded).
    ''' </summary>
    Friend NotInheritable Class TileEncoder

        ''' <summary>
        ''' A run covers at most 8 adjacent tiles, so with 64 px tiles one image command spans up to
        ''' 512 px.
        ''' </summary>
        Private Const MaxStrip As Integer = 8 ' tiles merged into one image command

        ''' <summary>
        ''' Source of Width, Height, Stride and the Bits pointer; every pixel read in this class
        ''' goes through it.
        ''' </summary>
        Private ReadOnly mG As ScreenGrabber
        ''' <summary>
        ''' Tile edge length in pixels; tiles on the right and bottom edges are clipped to the
        ''' screen.
        ''' </summary>
        Private ReadOnly mTs As Integer
        Private ReadOnly mCols As Integer
        Private ReadOnly mRows As Integer

        ''' <summary>
        ''' Uses the same Stride × Height layout as the grabber buffer, so one byte offset addresses
        ''' the same pixel in both; only tiles judged dirty are copied in.
        ''' </summary>
        Private ReadOnly mPrev As IntPtr ' unmanaged, last-sent bgrx frame
        ''' <summary>
        ''' Result of the diff pass, indexed (column, row), consumed by the write pass of the same
        ''' BuildFrame call.
        ''' </summary>
        Private ReadOnly mDirty(,) As Boolean
        ' Lossless refinement state, per tile:
        '   mNeedRefine — needs a crisp pass (drawn at quality<90, i.e. lossy).
        '   mChangedAt  — tick of the last pixel change, so a tile is only refined once it has
        '                 settled (never while it might still be mid-scroll/mid-animation).
        Private ReadOnly mNeedRefine(,) As Boolean
        ''' <summary>
        ''' Holds values of the caller's now argument; refine due means now − mChangedAt ≥
        ''' refineDelay.
        ''' </summary>
        Private ReadOnly mChangedAt(,) As Long
        ''' <summary>
        ''' Holds one tile line as Int32 pixels; tileSize long because no tile is wider than that.
        ''' </summary>
        Private ReadOnly mRow As Integer() ' reused line buffer
        ''' <summary>
        ''' Scratch stream reused by every Encode call; results leave it through ToArray, so the
        ''' next call may overwrite it.
        ''' </summary>
        Private ReadOnly mMs As New MemoryStream()
        ''' <summary>
        ''' One EncoderParameters per JPEG quality value, built on first use and reused afterwards.
        ''' </summary>
        Private ReadOnly mParams As New Dictionary(Of Integer, EncoderParameters)
        Private mFreed As Integer ' 1 once the shared buffers were freed (idempotent)
        ''' <summary>
        ''' Nothing when GDI+ has no JPEG encoder, which makes Encode fall back to PNG for every
        ''' tile.
        ''' </summary>
        Private Shared ReadOnly sJpeg As ImageCodecInfo = FindJpeg()

        Public Sub New(g As ScreenGrabber, tileSize As Integer)
            mG = g
            mTs = tileSize
            ' Ceiling division, e.g. width 1920 and tile 64 give 30 columns; height 1080 gives 17
            ' rows, the last only 56 px high.
            mCols = (g.Width + tileSize - 1) \ tileSize
            mRows = (g.Height + tileSize - 1) \ tileSize
            ' Sized like the grabber buffer, so the offsets computed in BuildFrame stay in range
            ' for both.
            mPrev = Runtime.InteropServices.Marshal.AllocHGlobal(g.Stride * g.Height)
            mDirty = New Boolean(mCols - 1, mRows - 1) {}
            mNeedRefine = New Boolean(mCols - 1, mRows - 1) {}
            mChangedAt = New Long(mCols - 1, mRows - 1) {}
            mRow = New Integer(tileSize - 1) {}
        End Sub

        Public Sub Dispose()
            ' Frees the unmanaged previous-frame copy; later BuildFrame calls would read freed
            ' memory.
            FreeBuffer()
            GC.SuppressFinalize(Me)
        End Sub

        ' Idempotent and fault-tolerant: freeing the buffer must never take the whole app down.
        Private Sub FreeBuffer()
            ' Exchange returns the old flag, so only the first caller sees 0 and frees; repeated
            ' calls do nothing.
            If Threading.Interlocked.Exchange(mFreed, 1) = 0 Then
                Try
                    Runtime.InteropServices.Marshal.FreeHGlobal(mPrev)
                Catch ex As Exception
                End Try
            End If
        End Sub

        ' every tile gets a lossless pass on the next idle frames
        Public Sub MarkAllForRefine()
            ' Setting mChangedAt to 0 makes every tile due on any idle frame where now ≥
            ' refineDelay, solid tiles included.
            For ri = 0 To mRows - 1
                For ti = 0 To mCols - 1
                    mNeedRefine(ti, ri) = True
                    mChangedAt(ti, ri) = 0
                Next
            Next
        End Sub

        ''' <summary>
        ''' Scans the installed GDI+ encoders for the JPEG format GUID.
        ''' </summary>
        Private Shared Function FindJpeg() As ImageCodecInfo
            For Each c In ImageCodecInfo.GetImageEncoders()
                If c.FormatID = ImageFormat.Jpeg.Guid Then Return c
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Builds a frame from the grabber buffer (fmt byte + blob per command).
        ''' [full]  every tile counts as changed.
        ''' [delta] the diffs, each run image-encoded; same-row horizontal runs
        '''         merge into one image command (≤ MaxStrip), so every command keeps
        '''         its own geometry ([u16 x,u16 y,u16 w,u16 h,u8 fmt,u32 blen,b]).
        ''' [refine] when nothing changed, settled lossy tiles are re-sent crisper,
        '''         within the byte budget.
        ''' Returns Nothing when there is nothing to send.
        ''' </summary>
        Public Function BuildFrame(frameId As Integer, full As Boolean, quality As Integer,
                                   allowRefine As Boolean, refineDelay As Integer,
                                   refineBudget As Integer, now As Long) As Byte()
            ' Three steps in fixed order: diff every tile into mDirty and mPrev, decide whether a
            ' refine pass is due, then write either delta commands or refine commands, never both.
            Dim ts = mTs
            Dim stride = mG.Stride
            Dim nonEmpty As Boolean
            Dim totalCommands As Integer
            ' lossless refine only runs on frames where nothing changed
            Dim wanted As Boolean
            ' pixel diff: compare each tile with the last sent frame, copy changed ones.
            ' Each tile diffs only its byte range per line (memcmp stops at the first
            ' differing line), so a large unchanged area stays cheap.
            nonEmpty = False
            ' Bottom row height is clipped, e.g. height 1080 and tile 64 give th = 1080 − 1024 =
            ' 56 for the last row.
            For ri = 0 To mRows - 1
                Dim by = ri * ts
                Dim th = Math.Min(ts, mG.Height - by)
                For ti = 0 To mCols - 1
                    Dim bx = ti * ts
                    Dim tw = Math.Min(ts, mG.Width - bx)
                    ' Four bytes per pixel, so only the tile's own span of each line is compared
                    ' or copied.
                    Dim bytes = New UIntPtr(CUInt(tw * 4))
                    ' A full frame marks every tile dirty, which also rewrites the whole of mPrev
                    ' and so resets the baseline.
                    Dim dirty = full
                    If Not dirty Then
                        For y = 0 To th - 1
                            Dim off = (by + y) * stride + bx * 4
                            If Native.memcmp(mG.Bits + off, mPrev + off, bytes) <> 0 Then dirty = True : Exit For
                        Next
                    End If
                    mDirty(ti, ri) = dirty
                    If dirty Then
                        nonEmpty = True
                        For y = 0 To th - 1
                            Dim off = (by + y) * stride + bx * 4
                            ' Updating mPrev here, before encoding, means the next diff compares
                            ' against exactly the pixels this frame sends from mG.Bits.
                            Native.CopyMemory(mPrev + off, mG.Bits + off, bytes)
                        Next
                    End If
                Next
            Next
            wanted = False
            ' Only idle frames look for refine work; a single due tile is enough to set wanted.
            If Not nonEmpty AndAlso allowRefine Then
                For ri = 0 To mRows - 1
                    For ti = 0 To mCols - 1
                        If mNeedRefine(ti, ri) AndAlso now - mChangedAt(ti, ri) >= refineDelay Then wanted = True : Exit For
                    Next

                    ' Exit For above leaves only the column loop, so the row loop is stopped here.
                    If wanted Then Exit For
                Next
            End If

            If Not nonEmpty AndAlso Not wanted Then Return Nothing
            Using ms = New MemoryStream()
                ' BinaryWriter writes little-endian; frameId takes bytes 0–3.
                Dim bw = New BinaryWriter(ms)
                bw.Write(frameId)
                ' Placeholder command count at bytes 4–5, patched once the real count is known.
                bw.Write(CUShort(0))
                totalCommands = 0
                If nonEmpty Then
                    ' horizontal merge of same-row changed runs (≤ MaxStrip tiles) into one
                    ' JPEG command; a single-colour tile ends the run and goes on its own.
                    For ri = 0 To mRows - 1
                        Dim by = ri * ts
                        Dim th = Math.Min(ts, mG.Height - by)
                        Dim runTi = -1
                        ' Runs one step past the last column; that extra step has dirty = False,
                        ' which flushes a run reaching the right edge.
                        For ti = 0 To mCols
                            Dim dirty = ti < mCols AndAlso mDirty(ti, ri)
                            Dim solid = False
                            Dim solidColor = 0
                            If dirty Then
                                ' Width is clipped for the last column the same way as in the diff
                                ' pass.
                                solid = IsSolid(ti * ts, by, Math.Min(ts, mG.Width - ti * ts), th, solidColor)
                                ' pixel change of this exact tile → refine-settle timer starts now
                                mChangedAt(ti, ri) = now
                                ' Only JPEG-drawn tiles below quality 90 need a crisp pass; a
                                ' solid fill or a quality ≥ 90 tile clears a pending flag.
                                mNeedRefine(ti, ri) = Not solid AndAlso quality < 90
                            End If

                            ' Example: dirty non-solid tiles 3, 4, 5 and clean tile 6: tile 3
                            ' opens the run, 4 and 5 merge, tile 6 flushes one command of width 3
                            ' × ts. A ninth tile (ti − runTi = 8) also flushes and then opens a
                            ' new run.
                            Dim merge =
                                dirty AndAlso Not solid AndAlso runTi >= 0 AndAlso ti - runTi < MaxStrip

                            If runTi >= 0 AndAlso Not merge Then
                                ' The width clip matters at the right edge, e.g. width 1900, ts
                                ' 64, run 26..29 flushed at ti 30: min(256, 1900 − 1664) = 236.
                                WriteImageTile(bw, runTi * ts, by, Math.Min((ti - runTi) * ts, mG.Width - runTi * ts),
                                               th, quality, False)

                                totalCommands += 1
                                ' Reset so the next dirty non-solid tile opens a fresh run; a
                                ' solid tile just ends the run without opening one.
                                runTi = -1
                            End If

                            If dirty Then
                                If solid Then
                                    ' single colour tile (desktop, solid dialog): a fill command
                                    ' instead of an image payload.
                                    bw.Write(CUShort(ti * ts))
                                    bw.Write(CUShort(by))
                                    bw.Write(CUShort(Math.Min(ts, mG.Width - ti * ts)))
                                    bw.Write(CUShort(th))
                                    bw.Write(CByte(3))
                                    bw.Write(4)
                                    bw.Write(solidColor)
                                    totalCommands += 1
                                Else
                                    ' A non-solid dirty tile that did not merge either starts a
                                    ' run here or, when the run was just flushed, starts the next
                                    ' one.
                                    If runTi < 0 Then
                                        runTi = ti
                                    End If
                                End If
                            End If
                        Next
                    Next
                Else
                    ' refine pass: settled lossy tiles are drawn again over the lossy base.
                    ' The per-frame budget keeps its share of bandwidth in check — leftovers
                    ' follow on the next idle frames.
                    Dim budget = refineBudget
                    For ri = 0 To mRows - 1
                        Dim by = ri * ts
                        Dim th = Math.Min(ts, mG.Height - by)
                        For ti = 0 To mCols - 1
                            ' Checked before each tile, so the tile that crosses the budget is
                            ' still sent; Exit For leaves only the column loop, and later rows
                            ' stop at this check as well.
                            If budget <= 0 Then Exit For
                            If mNeedRefine(ti, ri) AndAlso now - mChangedAt(ti, ri) >= refineDelay Then
                                ' Stream length before the write; the difference is this tile's
                                ' full cost, including its 13-byte header.
                                Dim before = ms.Length

                                ' refine: JPEG at quality 90 or lossless PNG, whichever is smaller
                                WriteImageTile(bw, ti * ts, by, Math.Min(ts, mG.Width - ti * ts), th, 90, True)
                                totalCommands += 1

                                ' Example: budget 40000 and a 12000-byte tile leave 28000 for the
                                ' rest of this frame.
                                budget -= CInt(ms.Length - before)

                                ' Cleared whichever format won, since either result is at least
                                ' quality 90.
                                mNeedRefine(ti, ri) = False
                            End If
                        Next
                    Next
                End If

                ' Happens on an idle frame when refine was wanted but refineBudget was 0 or less,
                ' so no tile got written.
                If totalCommands = 0 Then Return Nothing
                bw.Flush()

                Dim data = ms.ToArray()

                ' BitConverter uses the host byte order, which matches BinaryWriter's
                ' little-endian output on little-endian machines.
                Array.Copy(BitConverter.GetBytes(CUShort(totalCommands)), 0, data, 4, 2)
                Return data
            End Using
        End Function

        ''' <summary>True if the tile region is one single colour (exits on the first differing pixel).</summary>
        Private Function IsSolid(x As Integer, y As Integer, w As Integer, h As Integer, ByRef color As Integer) As Boolean
            Dim stride = mG.Stride
            ' Top-left pixel is the reference; whole 32-bit values are compared, the fourth byte
            ' included.
            color = Marshal.ReadInt32(mG.Bits, y * stride + x * 4)
            For row = 0 To h - 1
                ' Copies w Int32 pixels of one line; w never exceeds tileSize, so mRow always
                ' fits.
                Marshal.Copy(mG.Bits + (y + row) * stride + x * 4, mRow, 0, w)

                For px = 0 To w - 1
                    If mRow(px) <> color Then Return False
                Next
            Next

            ' Every line matched, so color holds the single value written into the fill command.
            Return True
        End Function

        ''' <summary>One image tile, fmt byte: 1=jpeg, 2=png (lossless). On refine the
        ''' PNG replaces the JPEG when it is smaller.</summary>
        Private Sub WriteImageTile(bw As BinaryWriter, x As Integer, y As Integer, w As Integer, h As Integer,
                                   quality As Integer, refine As Boolean)
            ' wraps the captured screen bits — no per-tile allocation; the encoder only
            ' reads during Save()
            Dim fmt As Byte = 1
            Dim data As Byte()
            ' Bitmap over existing memory: the grabber stride steps down the rows, and
            ' Format32bppRgb ignores the fourth byte. The Using ends the wrapper before the method
            ' returns.
            Using tileBmp = New Bitmap(w, h, mG.Stride, PixelFormat.Format32bppRgb,
                                       mG.Bits + y * mG.Stride + x * 4)
                ' Always encoded first; it is the only encoding on non-refine calls.
                data = Encode(tileBmp, quality, False)

                If refine Then
                    Dim png = Encode(tileBmp, 0, True)
                    ' PNG replaces the JPEG only when strictly smaller, so a tie keeps fmt 1.
                    If png.Length < data.Length Then
                        data = png
                        fmt = 2
                    End If
                End If
            End Using

            ' Geometry is written as UInt16, so coordinates and sizes must stay within 0..65535.
            bw.Write(CUShort(x))
            bw.Write(CUShort(y))
            bw.Write(CUShort(w))
            bw.Write(CUShort(h))
            bw.Write(fmt)
            ' Blob length as Int32, followed by the encoded bytes.
            bw.Write(data.Length)
            bw.Write(data)
        End Sub

        Private Function Encode(bmp As Bitmap, quality As Integer, png As Boolean) As Byte()
            ' Truncates the shared stream so this encode starts from an empty buffer.
            mMs.SetLength(0)
            If png OrElse sJpeg Is Nothing Then
                bmp.Save(mMs, ImageFormat.Png)
            Else
                Dim ps As EncoderParameters = Nothing
                If Not mParams.TryGetValue(quality, ps) Then
                    ps = New EncoderParameters(1)
                    ' The GDI+ Quality parameter takes a Long value, hence the CLng.
                    ps.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
                    mParams(quality) = ps
                End If

                bmp.Save(mMs, sJpeg, ps)
            End If

            Return mMs.ToArray()
        End Function

    End Class

    ''' <summary>One freehand shape. Coordinates are in the clients' working-screen
    ''' pixels. A new shape is always appended, never edited, so a shape can be
    ''' redrawn identically on every client.</summary>
    Public NotInheritable Class DrawShape
        Public Tool As DrawTool = DrawTool.Pen
        ''' <summary>
        ''' Default ink is an opaque red ARGB value, and the default width is 5 px.
        ''' </summary>
        Public Argb As Integer = Color.FromArgb(235, 30, 30).ToArgb()
        Public Width As Integer = 5
        Public ReadOnly Points As New List(Of Point)() ' screen pixels

        ''' <summary>[u8 tool][i32 argb][i32 width][i32 count][(i32 x,i32 y)×count]</summary>
        Public Function Pack() As Byte()
            ' Points beyond 4000 are dropped, matching the limit Unpack accepts.
            Dim n = Math.Min(Points.Count, 4000)
            ' VB array bounds are inclusive, so r holds 13 + n × 8 bytes, e.g. 2 points give 29
            ' bytes.
            Dim r(12 + n * 8) As Byte
            r(0) = CByte(Tool)
            Array.Copy(BitConverter.GetBytes(Argb), 0, r, 1, 4)
            Array.Copy(BitConverter.GetBytes(Width), 0, r, 5, 4)
            Array.Copy(BitConverter.GetBytes(n), 0, r, 9, 4)

            For i = 0 To n - 1
                Array.Copy(BitConverter.GetBytes(Points(i).X), 0, r, 13 + i * 8, 4)
                Array.Copy(BitConverter.GetBytes(Points(i).Y), 0, r, 17 + i * 8, 4)
            Next

            Return r
        End Function

        Public Shared Function Unpack(p As Byte()) As DrawShape
            ' Shorter than the 13-byte header means the data cannot be parsed.
            If p Is Nothing OrElse p.Length < 13 Then Return Nothing
            Dim s As New DrawShape()
            s.Tool = CType(p(0), DrawTool)
            s.Argb = BitConverter.ToInt32(p, 1)
            ' Width is clamped to 1..40 whatever the sender packed.
            s.Width = Math.Max(1, Math.Min(40, BitConverter.ToInt32(p, 5)))
            Dim n = BitConverter.ToInt32(p, 9)
            ' OrElse checks n > 4000 before n × 8 is computed, so the multiplication cannot
            ' overflow; a truncated point list returns Nothing.
            If n < 0 OrElse n > 4000 OrElse p.Length < 13 + n * 8 Then Return Nothing

            For i = 0 To n - 1
                s.Points.Add(New Point(BitConverter.ToInt32(p, 13 + i * 8),
                                       BitConverter.ToInt32(p, 17 + i * 8)))
            Next

            Return s
        End Function

        ''' <summary>Draws the shape: white casing underneath + the tool colour on top
        ''' (visible on any colour background). map turns a screen-pixel point into
        ''' the caller's context coords; scale = DPI factor for the pen width.</summary>
        Public Sub Render(g As Graphics, map As Func(Of Point, PointF), scale As Single)
            If Points.Count = 0 Then Return
            ' Stroke width in device pixels, at least 2, e.g. width 5 at scale 1 gives 5.
            Dim cap = Math.Max(2.0F, Width * scale)
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            ' tool colour for the pens and the dot
            Dim opaque = Color.FromArgb(Argb)

            ' The casing is semi-transparent white and wider than the ink, e.g. cap 5 gives 5 +
            ' max(2, 3) = 8; it is drawn first so the ink lies on top of it.
            Using casing = New Pen(Color.FromArgb(200, 255, 255, 255), cap + Math.Max(2.0F, cap * 0.6F)),
                  ink = New Pen(opaque, cap)

                ' Round caps and joins on both pens keep the casing edge even around corners and
                ' stroke ends.
                For Each pn In New Pen() {casing, ink}
                    pn.StartCap = Drawing2D.LineCap.Round
                    pn.EndCap = Drawing2D.LineCap.Round
                    pn.LineJoin = Drawing2D.LineJoin.Round
                Next

                Select Case Tool
                    Case DrawTool.Pen
                        Dim pts = Points.ConvertAll(Function(q) map(q)).ToArray()
                        ' A single point is drawn as a filled dot whose diameter equals the stroke
                        ' width.
                        If pts.Length = 1 Then
                            ' a single point: a zero-length line draws nothing → tap draws a dot
                            Dim R = cap
                            Using dot = New SolidBrush(opaque)
                                ' The dot is offset by half its diameter so it is centred on the
                                ' point.
                                g.FillEllipse(dot, pts(0).X - R / 2, pts(0).Y - R / 2, R, R)
                            End Using

                            Return
                        End If

                        g.DrawLines(casing, pts)
                        g.DrawLines(ink, pts)

                    Case DrawTool.Circle
                        ' Only the first and last points are used, as opposite corners of the box
                        ' the ellipse is inscribed in.
                        If Points.Count < 2 Then Return
                        Dim a = map(Points(0))
                        Dim b = map(Points(Points.Count - 1))
                        Dim ri = RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y),
                                                     Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))

                        ' skip (near-)zero rects
                        If ri.Width < 2 OrElse ri.Height < 2 Then Return
                        g.DrawEllipse(casing, ri)
                        g.DrawEllipse(ink, ri)

                    Case DrawTool.Arrow
                        ' Shaft runs from the first to the last point; the head sits at the last
                        ' point.
                        If Points.Count < 2 Then Return
                        Dim t1 = map(Points(0))
                        Dim t2 = map(Points(Points.Count - 1))
                        Dim vx = t2.X - t1.X, vy = t2.Y - t1.Y
                        ' Drags shorter than 3 px are skipped so that no arrow without a visible
                        ' direction is drawn.
                        If CSng(Math.Sqrt(vx * vx + vy * vy)) < 3 Then Return
                        ' Head length scales with the stroke, e.g. cap 5 gives max(16, 14) = 16.
                        Dim AH = Math.Max(cap * 3.2F, 14.0F)
                        Dim ang = Math.Atan2(vy, vx)
                        ' Barbs sit 0.45 rad either side of the shaft, measured back from the tip.
                        ' Example: a rightward arrow with ang 0 and AH 16 puts h1 at (tip.X −
                        ' 14.4, tip.Y + 7.0).
                        Dim h1 = New PointF(CSng(t2.X - AH * Math.Cos(ang - 0.45)), CSng(t2.Y - AH * Math.Sin(ang - 0.45)))
                        Dim h2 = New PointF(CSng(t2.X - AH * Math.Cos(ang + 0.45)), CSng(t2.Y - AH * Math.Sin(ang + 0.45)))
                        ' The casing pen draws all three lines before the ink pen, so no casing
                        ' lands over ink.
                        For Each pn In New Pen() {casing, ink}
                            g.DrawLine(pn, t1, t2)
                            g.DrawLine(pn, t2, h1)
                            g.DrawLine(pn, t2, h2)
                        Next
                End Select
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Borderless always-on-top layered window that shows the draw shapes.
    ''' It is click-through and non-activating, so it never takes the focus
    ''' or the mouse from the user.
    ''' </summary>
    Friend NotInheritable Class DrawOverlay

        ' own window + Forms message loop in a dedicated STA thread: a WinForms window
        ' is bound to the thread that created it and only pumps messages while that
        ' thread is inside Application.Run.
        Private mForm As OverlayForm
        ''' <summary>
        ''' Signalled once the form's handle exists, or when Run fails, so the constructor never
        ''' blocks on a dead thread.
        ''' </summary>
        Private ReadOnly mReady As New Threading.ManualResetEventSlim(False)
        ''' <summary>
        ''' A background thread does not keep the process alive after the other threads end.
        ''' </summary>
        Private mThread As New Threading.Thread(AddressOf Run) With {.IsBackground = True,
            .Name = "JRemote2-Draw"}

        Public Sub New()
            ' The apartment state must be set before Start.
            mThread.SetApartmentState(Threading.ApartmentState.STA)
            mThread.Start()
            ' Waits at most 3 s; if the form is still missing after that, Post drops actions until
            ' the handle exists.
            mReady.Wait(3000)
        End Sub

        Private Sub Run()
            Try
                MonitorList.MakeThreadDpiAware()
                mForm = New OverlayForm()
                Dim dummy = mForm.Handle

                ' force handle creation so posts work; the first AddShape/Redraw moves the
                ' hidden window onto the shapes
                mReady.Set()
                ' Pumps messages for the form until it closes, which ends this thread; the form
                ' stays parked off-screen until shapes arrive.
                Windows.Forms.Application.Run(mForm)
            Catch ex As Exception
                ' Also signalled on failure, so the constructor returns at once; Post then drops
                ' every action.
                mReady.Set()
            End Try
        End Sub

        ' posts to the overlay's UI thread; drops silently when the window isn't there
        Private Sub Post(a As Action)
            ' Reads the field once so the checks and BeginInvoke act on the same instance.
            Dim f = mForm
            If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return
            Try
                ' BeginInvoke queues onto the form's thread and returns at once; queued actions
                ' run in order.
                f.BeginInvoke(a)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Fire-and-forget (safe from the draw/render path).</summary>
        Public Sub Add(s As DrawShape, cap As Rectangle)
            ' A missing shape or an empty capture rectangle is dropped before anything is queued.
            If s Is Nothing OrElse cap.Width <= 0 OrElse cap.Height <= 0 Then Return
            ' The form's list keeps this same DrawShape instance, and Redraw reads its Points on
            ' the overlay thread.
            Post(Sub() mForm.AddShape(s, cap))
        End Sub

        Public Sub Clear()
            Post(Sub() mForm.ClearShapes())
        End Sub

        ' closes on the overlay's UI thread, after the posts already queued
        Public Sub Close()
            ' Queued behind earlier Add and Clear calls, so these still run before the form closes
            ' and Application.Run returns.
            Post(Sub()
                     Try
                         mForm.Close()
                     Catch ex As Exception
                     End Try
                 End Sub)
        End Sub

        ' borderless window: NOACTIVATE | TRANSPARENT (click-through) | TOOLWINDOW |
        ' TOPMOST | LAYERED
        Private NotInheritable Class OverlayForm
            Inherits Form

            ''' <summary>
            ''' Oldest first, capped at 200; touched only on the overlay thread.
            ''' </summary>
            Private ReadOnly mShapes As New List(Of DrawShape)()
            ''' <summary>
            ''' Capture rectangle in desktop coordinates; shape points are relative to its top-left
            ''' corner.
            ''' </summary>
            Private mCap As Rectangle

            Public Sub New()
                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                ShowInTaskbar = False
                StartPosition = FormStartPosition.Manual
                TopMost = True

                ' parked far off-screen until the first shape arrives; Redraw
                ' brings it to the shapes.
                Bounds = New Rectangle(-32000, -32000, 10, 10)
            End Sub

            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    ' Lets Show display the window without taking the focus.
                    Return True
                End Get
            End Property

            Protected Overrides ReadOnly Property CreateParams As CreateParams
                Get
                    Dim p = MyBase.CreateParams
                    ' WS_EX bits; LAYERED is what UpdateLayeredWindow in SetBitmap needs.
                    p.ExStyle = p.ExStyle Or &H80000 _      ' LAYERED
                                Or &H20 _                   ' TRANSPARENT (click-through)
                                Or &H80 _                   ' TOOLWINDOW
                                Or &H8000000 _              ' NOACTIVATE
                                Or &H8                      ' TOPMOST
                    Return p
                End Get
            End Property

            Public Sub AddShape(s As DrawShape, cap As Rectangle)
                Try
                    ' Latest capture rectangle wins and applies to every kept shape at the next
                    ' Redraw.
                    If cap <> mCap Then mCap = cap
                    mShapes.Add(s)
                    ' Dropping the oldest shape keeps at most 200 in the list.
                    If mShapes.Count > 200 Then mShapes.RemoveAt(0)
                    Redraw()
                Catch ex As Exception
                End Try
            End Sub

            Public Sub ClearShapes()
                Try
                    mShapes.Clear()
                    Redraw()
                Catch ex As Exception
                End Try
            End Sub

            ' Window only covers the BOUNDING BOX of the shapes (+ padding), not the
            ' whole captured screen, which keeps the layered bitmap small.
            Private Sub Redraw()
                Try
                    ' Nothing to show, or no usable capture area, hides the window instead of
                    ' drawing.
                    If mShapes.Count = 0 OrElse mCap.Width <= 0 OrElse mCap.Height <= 0 Then
                        If Visible Then Hide()
                        Return
                    End If

                    Dim minx = Integer.MaxValue, miny = Integer.MaxValue
                    Dim maxx = Integer.MinValue, maxy = Integer.MinValue
                    Dim pad = 30
                    For Each sh In mShapes
                        ' Padding follows the widest stroke, e.g. width 5 gives 45, never below
                        ' 30, to leave room for casing, dots and arrow heads.
                        pad = Math.Max(pad, sh.Width * 5 + 20)
                        For Each q In sh.Points
                            If q.X < minx Then minx = q.X
                            If q.Y < miny Then miny = q.Y
                            If q.X > maxx Then maxx = q.X
                            If q.Y > maxy Then maxy = q.Y
                        Next
                    Next

                    ' Shapes exist but all have empty point lists.
                    If minx = Integer.MaxValue Then
                        If Visible Then Hide() : Return
                        Return
                    End If

                    ' Capture-relative box, clipped to the capture area. Example: points from
                    ' (10,20) to (300,200) with pad 45 give LTRB(−35, −25, 345, 245), clipped to
                    ' (0, 0, 345, 245).
                    Dim box = Rectangle.FromLTRB(minx - pad, miny - pad, maxx + pad, maxy + pad)
                    box.Intersect(New Rectangle(0, 0, mCap.Width, mCap.Height))
                    If box.Width <= 0 OrElse box.Height <= 0 Then
                        If Visible Then Hide() : Return
                        Return
                    End If

                    ' Box origin; subtracting it maps shape points into bitmap coordinates.
                    Dim oX = box.X, oY = box.Y
                    ' Premultiplied ARGB is the pixel layout that per-pixel alpha in
                    ' UpdateLayeredWindow blends.
                    Using bmp = New Bitmap(box.Width, box.Height, Imaging.PixelFormat.Format32bppPArgb)
                        Using g = Graphics.FromImage(bmp)
                            ' Unpainted pixels stay fully transparent, so only the strokes show.
                            g.Clear(Color.Transparent)
                            For Each sh In mShapes
                                ' Scale 1 because the mapping is pixel to pixel.
                                sh.Render(g, Function(p) New PointF(p.X - oX, p.Y - oY), 1.0F)
                            Next
                        End Using

                        If Not Visible Then Show()
                        ' Desktop position is the capture origin plus the box offset.
                        SetBitmap(bmp, New Point(mCap.X + oX, mCap.Y + oY))
                    End Using
                Catch ex As Exception
                End Try
            End Sub

            ' pre-multiplied 32 bit bitmap → one call sets window position and content
            Private Sub SetBitmap(bmp As Bitmap, loc As Point)
                ' Screen DC for the destination; released in Finally.
                Dim screenDC = GetDC(IntPtr.Zero)
                Dim memDC = CreateCompatibleDC(screenDC)
                Dim hBmp = IntPtr.Zero, hOld = IntPtr.Zero
                Try
                    ' GDI copy of the bitmap for the memory DC to select; this method owns it and
                    ' deletes it.
                    hBmp = bmp.GetHbitmap(Color.FromArgb(0))
                    hOld = SelectObject(memDC, hBmp)
                    Dim size As New SZ() With {.W = bmp.Width, .H = bmp.Height}
                    Dim src As New PT()
                    Dim dst As New PT() With {.X = loc.X, .Y = loc.Y}
                    Dim blend As New BLENDFUNCTION() With {.BlendOp = 0, .BlendFlags = 0,
                        .SourceConstantAlpha = 255, .AlphaFormat = 1} ' AC_SRC_ALPHA
                    ' One call sets position, size and content from memDC at (0,0), with per-pixel
                    ' alpha (ULW_ALPHA).
                    UpdateLayeredWindow(Handle, screenDC, dst, size, memDC, src, 0, blend, 2) ' ULW_ALPHA
                Finally
                    ReleaseDC(IntPtr.Zero, screenDC)

                    ' The old object is selected back first, so the bitmap is not deleted while
                    ' still selected into memDC.
                    If hBmp <> IntPtr.Zero Then SelectObject(memDC, hOld) : DeleteObject(hBmp)
                    DeleteDC(memDC)
                End Try
            End Sub

            ''' <summary>
            ''' Pack 1 keeps the four bytes contiguous, the layout the native BLENDFUNCTION uses.
            ''' </summary>
            <StructLayout(LayoutKind.Sequential, Pack:=1)>
            Private Structure BLENDFUNCTION
                Public BlendOp, BlendFlags, SourceConstantAlpha, AlphaFormat As Byte
            End Structure

            ''' <summary>
            ''' Two Int32 fields in order, matching the native POINT passed by reference.
            ''' </summary>
            Private Structure PT
                Public X As Integer, Y As Integer
            End Structure

            ''' <summary>
            ''' Two Int32 fields in order, matching the native SIZE passed by reference.
            ''' </summary>
            Private Structure SZ
                Public W As Integer, H As Integer
            End Structure

            <Runtime.InteropServices.DllImport("user32.dll", SetLastError:=True)>
            Private Shared Function UpdateLayeredWindow(hwnd As IntPtr, hdcDst As IntPtr, ByRef pptDst As PT,
                ByRef psize As SZ, hdcSrc As IntPtr, ByRef pprSrc As PT, crKey As Integer,
                ByRef pblend As BLENDFUNCTION, dwFlags As Integer) As Boolean
            End Function

            <Runtime.InteropServices.DllImport("user32.dll")>
            Private Shared Function GetDC(hWnd As IntPtr) As IntPtr
            End Function

            <Runtime.InteropServices.DllImport("user32.dll")>
            Private Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
            End Function

            <Runtime.InteropServices.DllImport("gdi32.dll")>
            Private Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
            End Function

            <Runtime.InteropServices.DllImport("gdi32.dll")>
            Private Shared Function DeleteDC(hdc As IntPtr) As Boolean
            End Function

            <Runtime.InteropServices.DllImport("gdi32.dll")>
            Private Shared Function SelectObject(hdc As IntPtr, h As IntPtr) As IntPtr
            End Function

            <Runtime.InteropServices.DllImport("gdi32.dll")>
            Private Shared Function DeleteObject(h As IntPtr) As Boolean
            End Function
        End Class

    End Class

End Namespace
