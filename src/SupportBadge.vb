' Draws a badge (a red rounded card with a soft shadow, a pulsing white dot, a title and an
' optional subtitle) into an offscreen bitmap and hands it to a layered, click-through,
' non-activating topmost window, so nothing is drawn through normal painting. Caption and
' SubCaption first re-measure the badge with MeasureBadge and then call Render. Render also runs
' on handle creation, on size and location changes, and on every tick of mPulse, which starts only
' once the handle exists. Render passes each finished frame to Apply, and mScale, read once in the
' constructor, scales every size and font.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
''' <summary>
''' 원격지원 중임을 화면에 표시하는 배지 창.
''' - 모니터 DPI 배율로 글자·크기를 확대하고 맥동 점을 두어 또렷하게 보이게 한다.
''' - WS_EX_TRANSPARENT + WS_EX_NOACTIVATE 로 클릭/포커스를 가로채지 않는다.
''' </summary>
Public Class SupportBadge

    ''' <summary>
    ''' Blend settings for UpdateLayeredWindow, packed as four bytes with no padding so the layout
    ''' matches the native structure.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure BLENDFUNCTION
        Public BlendOp As Byte
        Public BlendFlags As Byte
        Public SourceConstantAlpha As Byte
        Public AlphaFormat As Byte
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure POINT32
        Public x As Integer
        Public y As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure SIZE32
        Public cx As Integer
        Public cy As Integer
    End Structure

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function UpdateLayeredWindow(hwnd As IntPtr, hdcDst As IntPtr,
        ByRef pptDst As POINT32, ByRef psize As SIZE32, hdcSrc As IntPtr,
        ByRef pptSrc As POINT32, crKey As Integer, ByRef pblend As BLENDFUNCTION,
        dwFlags As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetDC(hWnd As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function CreateCompatibleDC(hDC As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SelectObject(hDC As IntPtr, hObject As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' WS_EX_LAYERED is what lets Apply supply the whole window image through UpdateLayeredWindow.
    ''' </summary>
    Private Const WS_EX_LAYERED As Integer = &H80000
    Private Const WS_EX_TRANSPARENT As Integer = &H20
    Private Const WS_EX_TOOLWINDOW As Integer = &H80
    Private Const WS_EX_NOACTIVATE As Integer = &H8000000
    Private Const WS_EX_TOPMOST As Integer = &H8

    ''' <summary>
    ''' Each tick re-renders, about 20 frames a second; it is started in OnHandleCreated and stopped
    ''' in Dispose.
    ''' </summary>
    Private ReadOnly mPulse As New Windows.Forms.Timer With {.Interval = 50}
    ''' <summary>
    ''' Render takes its elapsed time modulo 1600 ms as the pulse phase, so the animation speed does
    ''' not depend on how regularly ticks arrive.
    ''' </summary>
    Private ReadOnly mClock As Stopwatch = Stopwatch.StartNew()
    Private mText As String = "원격지원 중"
    ''' <summary>
    ''' DPI factor, never below 1; every pixel size and font size is multiplied by it.
    ''' </summary>
    Private mScale As Single = 1.0F
    Private mSub As String = ""

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        Text = "원격지원 중"
        Try
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                ' 144 DPI gives a scale of 1.5; anything at or below 96 DPI, or a failure here,
                ' leaves 1.0.
                mScale = Math.Max(1.0F, g.DpiX / 96.0F)
            End Using
        Catch
        End Try
        ' The handle does not exist yet, so this does not render; the first frame comes from
        ' OnHandleCreated.
        Size = MeasureBadge()
        AddHandler mPulse.Tick, Sub() Render()
    End Sub

    Public Property Caption As String
        Get
            Return mText
        End Get
        Set(value As String)
            ' Null, empty or whitespace input falls back to the default caption, so the title is
            ' never blank.
            mText = If(String.IsNullOrWhiteSpace(value), "원격지원 중", value)
            Size = MeasureBadge()
            ' A new size renders through OnSizeChanged; this call covers a text change that leaves
            ' the size the same.
            Render()
        End Set
    End Property

    ''' <summary>배지의 보조 문구. 비우면 제목만 표시.</summary>
    Public Property SubCaption As String
        Get
            Return mSub
        End Get
        Set(value As String)
            ' Nothing becomes empty, and whitespace-only text trims to empty, which returns the
            ' badge to its shorter single-line layout.
            mSub = If(value, "").Trim
            Size = MeasureBadge()
            Render()
        End Set
    End Property

    Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp = MyBase.CreateParams
            ' TRANSPARENT passes mouse input to the windows beneath, NOACTIVATE together with
            ' ShowWithoutActivation leaves focus where the user has it, and TOOLWINDOW keeps the
            ' badge off the taskbar.
            cp.ExStyle = cp.ExStyle Or WS_EX_LAYERED Or WS_EX_TRANSPARENT Or WS_EX_TOOLWINDOW Or WS_EX_NOACTIVATE Or WS_EX_TOPMOST
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Render()
        mPulse.Start()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        If Me.IsHandleCreated Then Render()
    End Sub

    ''' <summary>
    ''' Each call returns a new pixel-sized Font, so the DPI scale applies directly; callers dispose
    ''' it with Using.
    ''' </summary>
    Private Function TitleFont() As Font
        Return New Font("맑은 고딕", 24 * mScale, FontStyle.Bold, GraphicsUnit.Pixel)
    End Function

    Private Function SubFont() As Font
        Return New Font("맑은 고딕", 14 * mScale, FontStyle.Bold, GraphicsUnit.Pixel)
    End Function

    Private ReadOnly Property Pad As Single
        Get
            Return 6 * mScale
        End Get
    End Property

    Private Function MeasureBadge() As Size
        Using f As Font = TitleFont(), sf As Font = SubFont()
            Dim tw As Integer = TextRenderer.MeasureText(mText, f).Width
            Dim sw As Integer = If(mSub = "", 0, TextRenderer.MeasureText(mSub, sf).Width)
            ' The width is the larger of the title plus dot space and the subtitle, plus margins
            ' and Pad. At scale 1, with a 100 px title and no subtitle, the badge is 176 by 56; a
            ' subtitle raises the height to 76.
            Dim w As Single = Math.Max(tw + 34 * mScale, sw) + 36 * mScale
            Dim h As Single = If(mSub = "", 50, 70) * mScale
            Return New Size(CInt(w + Pad), CInt(h + Pad))
        End Using
    End Function

    Private Sub Render()
        ' Before the handle exists there is no window to update, so this returns; a zero size
        ' would make an invalid bitmap.
        If Not Me.IsHandleCreated OrElse Me.IsDisposed OrElse Me.Width <= 0 OrElse Me.Height <= 0 Then Return
        ' Any failure while drawing or applying is swallowed, so that frame is simply skipped and
        ' the next tick tries again.
        Try
            Using bmp As New Bitmap(Me.Width, Me.Height, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
                    g.Clear(Color.Transparent)
                    ' The card is inset so the shadow fits inside the bitmap. At scale 1, a 56 px
                    ' high window gives a card from y 1 to 51, and the deepest shadow copy ends at
                    ' y 55.
                    Dim r As New RectangleF(1 * mScale, 1 * mScale, Me.Width - Pad, Me.Height - Pad)
                    Dim rad As Single = 12 * mScale
                    ' Four copies of the card, each shifted d/2 right and d down with alpha 22;
                    ' they overlap most next to the card, so the shadow fades outward.
                    For d = 4 To 1 Step -1
                        Using sp As GraphicsPath = RoundRect(New RectangleF(r.X + d * mScale * 0.5F, r.Y + d * mScale, r.Width, r.Height), rad)
                            Using sb As New SolidBrush(Color.FromArgb(22, 0, 0, 0))
                                g.FillPath(sb, sp)
                            End Using
                        End Using
                    Next
                    Using path = RoundRect(r, rad)
                        Using bg As New LinearGradientBrush(r, Color.FromArgb(245, 230, 40, 40), Color.FromArgb(245, 190, 20, 28), LinearGradientMode.Vertical)
                            g.FillPath(bg, path)
                        End Using
                        Using bp As New Pen(Color.FromArgb(110, 255, 255, 255), 1)
                            g.DrawPath(bp, path)
                        End Using
                    End Using
                    ' With a subtitle, the title band takes the top 42 scaled pixels and the
                    ' subtitle fills the rest; without one, the title is centred on the whole
                    ' card.
                    Dim titleH As Single = If(mSub = "", r.Height, 42 * mScale)
                    Dim phase As Double = (mClock.ElapsedMilliseconds Mod 1600) / 1600.0
                    ' Cosine over a 1600 ms period: at 0 ms pulse is 1 (halo radius 11, alpha 110
                    ' at scale 1), and at 800 ms it is 0 (radius 6, alpha 40).
                    Dim pulse As Double = 0.5 + 0.5 * Math.Cos(phase * 2 * Math.PI)
                    Dim cx As Single = r.X + 22 * mScale
                    Dim cy As Single = r.Y + If(mSub = "", r.Height / 2, 24 * mScale)
                    Dim halo As Double = (6 + 5 * pulse) * mScale
                    Using hb As New SolidBrush(Color.FromArgb(CInt(40 + 70 * pulse), 255, 255, 255))
                        g.FillEllipse(hb, CSng(cx - halo), CSng(cy - halo), CSng(halo * 2), CSng(halo * 2))
                    End Using
                    Dim dot As Single = 5.5F * mScale
                    Using db As New SolidBrush(Color.White)
                        g.FillEllipse(db, cx - dot, cy - dot, dot * 2, dot * 2)
                    End Using
                    Using sf As New StringFormat With {.LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Near, .FormatFlags = StringFormatFlags.NoWrap}
                        Using tf As Font = TitleFont()
                            Using tb As New SolidBrush(Color.White)
                                ' A 40-pixel band centred on the dot's height, starting to the
                                ' right of the dot; NoWrap keeps the caption on one line.
                                Dim tr As New RectangleF(r.X + 36 * mScale, cy - 20 * mScale, r.Width - 40 * mScale, 40 * mScale)
                                g.DrawString(mText, tf, tb, tr, sf)
                            End Using
                        End Using
                        If mSub <> "" Then
                            Using sfont As Font = SubFont()
                                Using sbr As New SolidBrush(Color.FromArgb(240, 255, 236, 236))
                                    ' The area below the title band, less a 6-pixel bottom margin;
                                    ' at scale 1 the card is 70 high, which leaves 22 pixels.
                                    Dim subr As New RectangleF(r.X + 36 * mScale, r.Y + titleH, r.Width - 40 * mScale, r.Height - titleH - 6 * mScale)
                                    g.DrawString(mSub, sfont, sbr, subr, sf)
                                End Using
                            End Using
                        End If
                    End Using
                End Using
                Apply(bmp)
            End Using
        Catch
        End Try
    End Sub

    Private Function RoundRect(r As RectangleF, radius As Single) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim d As Single = radius * 2
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' The window takes the bitmap's size and the form's current Left and Top with every call,
    ''' which is why moves and resizes re-render.
    ''' </summary>
    Private Sub Apply(bmp As Bitmap)
        Dim screenDC As IntPtr = GetDC(IntPtr.Zero)
        Dim memDC As IntPtr = CreateCompatibleDC(screenDC)
        Dim hBmp As IntPtr = IntPtr.Zero
        Dim old As IntPtr = IntPtr.Zero
        Try
            hBmp = bmp.GetHbitmap(Color.FromArgb(0))
            old = SelectObject(memDC, hBmp)
            Dim size As New SIZE32 With {.cx = bmp.Width, .cy = bmp.Height}
            Dim src As New POINT32
            Dim pos As New POINT32 With {.x = Me.Left, .y = Me.Top}
            Dim bl As New BLENDFUNCTION With {.BlendOp = 0, .BlendFlags = 0, .SourceConstantAlpha = 255, .AlphaFormat = 1}
            UpdateLayeredWindow(Me.Handle, screenDC, pos, size, memDC, src, 0, bl, 2)
        Finally
            ' Cleanup runs even if the update fails. The old object is selected back before the
            ' bitmap is deleted, since GDI should not delete a bitmap still selected into a DC; if
            ' GetHbitmap failed, there is nothing to restore.
            ReleaseDC(IntPtr.Zero, screenDC)
            If hBmp <> IntPtr.Zero Then
                SelectObject(memDC, old)
                DeleteObject(hBmp)
            End If
            DeleteDC(memDC)
        End Try
    End Sub

    Protected Overrides Sub OnLocationChanged(e As EventArgs)
        MyBase.OnLocationChanged(e)
        If Me.IsHandleCreated Then Render()
    End Sub

End Class
