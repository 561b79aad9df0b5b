' A RichTextBox with its own right-click menu, plain-text or rich paste, hand-off of pasted images
' and files to the host, picture insertion, word colouring and link opening. Paste requests reach
' mnuPaste_Click either from the menu or from ProcessCmdKey on Ctrl+V or Shift+Insert. Both routes
' check the clipboard through ClipboardHasImage and ClipboardHasFiles before calling the matching
' TryRaise function. Picture insertion runs InsertImage, which builds an RTF fragment from
' GetFontTable, GetImagePrefix and getRtfImage and writes it through SelectedRtf.
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Collections.Specialized
Imports System.ComponentModel

Partial Public Class MyRichTextBox
    Inherits RichTextBox

    Dim WithEvents mnuRichMenu As System.Windows.Forms.ContextMenuStrip
    Dim WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuPaste As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuCut As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuUndo As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuRedo As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Dim WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Dim WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuToday As System.Windows.Forms.ToolStripMenuItem
    Dim WithEvents mnuTime As System.Windows.Forms.ToolStripMenuItem

    ''' <summary>
    ''' When True, paste inserts only the clipboard text at the caret. When False, pasting goes
    ''' through the base RichTextBox paste, so clipboard formatting is kept.
    ''' </summary>
    Public Property PasteByPlainText As Boolean = True
    Public Property SecondTag As Object = Nothing
    Public Property FileName As String = String.Empty

    Private Structure RtfFontFamilyDef
        Const Unknown As String = "\fnil"
        Const Roman As String = "\froman"
        Const Swiss As String = "\fswiss"
        Const Modern As String = "\fmodern"
        Const Script As String = "\fscript"
        Const Decor As String = "\fdecor"
        Const Technical As String = "\ftech"
        Const BiDirect As String = "\fbidi"
    End Structure

    Public Sub New()
        MyBase.New()

        ' Keeps the selection drawn after focus moves away, so the text a menu command will act on
        ' stays visible.
        Me.HideSelection = False

        Me.mnuRichMenu = New System.Windows.Forms.ContextMenuStrip
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuCut = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuUndo = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuRedo = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuTime = New System.Windows.Forms.ToolStripMenuItem

        Me.mnuRichMenu.Name = "ContextMenuStrip1"
        Me.mnuRichMenu.Size = New System.Drawing.Size(127, 142)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(126, 22)
        Me.mnuCopy.Text = "복사"
        '
        'mnuPaste
        '
        Me.mnuPaste.Name = "mnuPaste"
        Me.mnuPaste.Size = New System.Drawing.Size(126, 22)
        Me.mnuPaste.Text = "붙여넣기"
        '
        'mnuCut
        '
        Me.mnuCut.Name = "mnuCut"
        Me.mnuCut.Size = New System.Drawing.Size(126, 22)
        Me.mnuCut.Text = "잘라내기"
        '
        'mnuUndo
        '
        Me.mnuUndo.Name = "mnuUndo"
        Me.mnuUndo.Size = New System.Drawing.Size(126, 22)
        Me.mnuUndo.Text = "실행취소"
        '
        'mnuRedo
        '
        Me.mnuRedo.Name = "mnuRedo"
        Me.mnuRedo.Size = New System.Drawing.Size(126, 22)
        Me.mnuRedo.Text = "다시 실행"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(123, 6)
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(126, 22)
        Me.mnuSelectAll.Text = "모두 선택"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(123, 6)
        '
        'mnuToday
        '
        Me.mnuToday.Name = "mnuToday"
        Me.mnuToday.Size = New System.Drawing.Size(126, 22)
        Me.mnuToday.Text = "오늘 날짜 삽입"
        '
        'mnuTime
        '
        Me.mnuTime.Name = "mnuTime"
        Me.mnuTime.Size = New System.Drawing.Size(126, 22)
        Me.mnuTime.Text = "현재 시간 삽입"
        '
        'mnuRichMenu
        '
        Me.mnuRichMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopy, Me.mnuPaste, Me.mnuCut, Me.mnuUndo, Me.mnuRedo, Me.ToolStripSeparator1, Me.mnuSelectAll, ToolStripSeparator2, Me.mnuToday, Me.mnuTime})
        ' Attaching the strip here makes it open on right-click. Its Opening handler refreshes
        ' each item's Enabled state each time.
        Me.ContextMenuStrip = Me.mnuRichMenu

    End Sub

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Me.Copy()
    End Sub

    Private Sub mnuPaste_Click(sender As Object, e As EventArgs) Handles mnuPaste.Click
        ' ImagePastedEvent is the hidden backing field of the ImagePasted event, so this test
        ' means a handler is attached. An image or file only takes priority when the clipboard
        ' holds no text at all.
        If ImagePastedEvent IsNot Nothing AndAlso
          Not Clipboard.ContainsText() AndAlso ClipboardHasImage() Then
            TryRaiseImagePaste()
            Exit Sub
        End If
        If FilesPastedEvent IsNot Nothing AndAlso
          Not Clipboard.ContainsText() AndAlso ClipboardHasFiles() Then
            TryRaiseFilesPaste()
            Exit Sub
        End If
        If PasteByPlainText Then
            Dim StartPos = Me.SelectionStart
            ' Clipboard.GetText returns an empty string when no text is present, so this branch
            ' then just deletes the selection.
            Dim paste_text = Clipboard.GetText()
            Me.SelectedText = paste_text
            ' Moves the caret to just after the inserted text. For example, a start of 10 and 5
            ' pasted characters leave the caret at 15.
            Me.SelectionStart = StartPos + paste_text.Length
        Else
            ' With nothing selected, the insertion formatting is reset to the control defaults.
            ' Pasted content that carries no formatting of its own then takes those defaults
            ' instead of the style at the caret.
            If SelectionLength = 0 Then
                SelectionColor = Me.ForeColor
                SelectionFont = Me.Font
                SelectionBackColor = Me.BackColor
            End If
            MyBase.Paste()
        End If

        Me.Focus()
        Me.Invalidate()
    End Sub

    Private Sub mnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCut.Click
        Me.Cut()
        Me.Focus()
    End Sub

    Private Sub mnuUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUndo.Click
        Me.Undo()
    End Sub

    Private Sub mnuRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRedo.Click
        Redo()
    End Sub
    Private Sub mnuRichMenu_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuRichMenu.Opening
        ' Clipboard reads can throw when another process holds the clipboard. With this, any
        ' failing line is skipped and the menu still opens.
        On Error Resume Next
        If PasteByPlainText Then
            ' In plain-text mode, Paste is enabled for text, for an image or image file if
            ' ImagePasted has a handler, or for files if FilesPasted has one. It is never enabled
            ' on a read-only box. In rich mode it is always enabled.
            mnuPaste.Enabled = (CanPaste(DataFormats.GetFormat(DataFormats.Text)) OrElse (ImagePastedEvent IsNot Nothing AndAlso ClipboardHasImage()) OrElse (FilesPastedEvent IsNot Nothing AndAlso ClipboardHasFiles())) AndAlso Not [ReadOnly]
        Else
            mnuPaste.Enabled = True
        End If

        mnuUndo.Enabled = CanUndo AndAlso Not [ReadOnly]
        mnuRedo.Enabled = CanRedo AndAlso Not [ReadOnly]
        mnuCopy.Enabled = SelectionLength > 0
        mnuCut.Enabled = SelectionLength > 0 AndAlso Not [ReadOnly]

        mnuToday.Enabled = Not [ReadOnly]
        mnuTime.Enabled = mnuToday.Enabled
    End Sub
    Private Sub mnuSelectAll_Click(sender As Object, e As EventArgs) Handles mnuSelectAll.Click
        ' TextLength is converted to Boolean, so any non-zero length counts as True and an empty
        ' box is left untouched.
        If TextLength Then
            SelectionStart = 0
            SelectionLength = TextLength
        End If
    End Sub
    Private Sub mnuToday_Click(sender As Object, e As EventArgs) Handles mnuToday.Click
    End Sub
    Private Sub mnuTime_Click(sender As Object, e As EventArgs) Handles mnuTime.Click
    End Sub

    ''' <summary>
    ''' Builds a one-entry RTF font table for fnt. The family control word is looked up in
    ''' fontFamilyMapping by family name, and the "UNKNOWN" entry is used when the name has no
    ''' entry.
    ''' </summary>
    Private Function GetFontTable(ByVal fnt As Font) As String
        Const FONT_Unknown As String = "\fnil"
        Const FONT_Roman As String = "\froman"
        Const FONT_Swiss As String = "\fswiss"
        Const FONT_Modern As String = "\fmodern"
        Dim sb As StringBuilder = New StringBuilder()

        sb.Append("{\fonttbl{\f0")

        Dim fontFamilyMapping As HybridDictionary = New HybridDictionary()
        fontFamilyMapping.Add(FontFamily.GenericMonospace.Name, FONT_Modern)
        ' Set by name rather than added, as two generic families can resolve to the same font.
        fontFamilyMapping(FontFamily.GenericSansSerif.Name) = FONT_Swiss
        fontFamilyMapping(FontFamily.GenericSerif.Name) = FONT_Roman
        fontFamilyMapping.Add("UNKNOWN", FONT_Unknown)

        sb.Append(If(fontFamilyMapping.Contains(fnt.FontFamily.Name), fontFamilyMapping(fnt.FontFamily.Name), fontFamilyMapping("UNKNOWN")))

        sb.Append("\fcharset0 ")
        sb.Append(fnt.Name)
        sb.Append(";}}")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds the RTF picture header that sizes the metafile data written by getRtfImage. \picw and
    ''' \pich are in hundredths of a millimetre (2540 per inch), and \picwgoal and \pichgoal are in
    ''' twips (1440 per inch).
    ''' </summary>
    Private Function GetImagePrefix(ByVal _image As Image) As String
        Dim xDpi As Single
        Dim yDpi As Single
        Dim sb As StringBuilder
        Dim picW As Integer
        Dim picH As Integer
        Dim picwGoal As Integer
        Dim pichGoal As Integer

        sb = New StringBuilder()

        ' Uses the DPI of the control's screen surface to turn pixels into inches.
        Using gfx = CreateGraphics()
            xDpi = gfx.DpiX
            yDpi = gfx.DpiY
        End Using

        ' Example: a 192-pixel-wide image at 96 DPI is 2 inches, giving picW 5080 and picwGoal
        ' 2880.
        picW = CInt((_image.Width / xDpi) * 2540)
        picH = CInt((_image.Height / yDpi) * 2540)
        picwGoal = CInt((_image.Width / xDpi) * 1440)
        pichGoal = CInt((_image.Height / yDpi) * 1440)

        sb.Append("{\pict\wmetafile8")
        sb.Append("\picw")
        sb.Append(picW)
        sb.Append("\pich")
        sb.Append(picH)
        sb.Append("\picwgoal")
        sb.Append(picwGoal)
        sb.Append("\pichgoal")
        sb.Append(pichGoal)
        sb.Append(" ")

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Draws img into an in-memory enhanced metafile, converts that to Windows metafile bytes
    ''' through GDI+, and returns them as a hex string for the body of an RTF \pict group.
    ''' </summary>
    Private Function getRtfImage(ByVal img As Image) As String
        Dim metaStream As MemoryStream = Nothing
        Dim mf As Metafile = Nothing
        Dim ienhMetafile As IntPtr
        Dim rtf As StringBuilder

        Try
            rtf = New StringBuilder()
            metaStream = New MemoryStream()

            Using gfx = CreateGraphics()
                Dim thdc = gfx.GetHdc()
                ' The metafile is created against the screen device context, which is released
                ' right after. The Using block only supplies that reference context.
                mf = New Metafile(metaStream, thdc)
                gfx.ReleaseHdc(thdc)
            End Using

            Using g = Graphics.FromImage(mf)
                ' Draws the image at its pixel size from the origin, so the metafile bounds match
                ' the sizes given by GetImagePrefix.
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height))
            End Using

            ienhMetafile = mf.GetHenhmetafile()   ' invalidates mf and returns an enhanced metafile handle
            ' The first call passes a zero size and no buffer, so GDI+ returns only the number of
            ' bytes needed. The second call fills a buffer of exactly that size.
            Dim bufferSize As UInteger = GdipEmfToWmfBits(ienhMetafile, 0, Nothing, 8, EmfToWmfBitsFlags.EmfToWmfBitsFlagsDefault)

            Dim buffer As Byte() = New Byte(bufferSize - 1) {}
            ' GDI+ will convert the enhanced metafile to its windows 3.1 counterpart and copy those bytes to a buffer
            GdipEmfToWmfBits(ienhMetafile, bufferSize, buffer, 8, EmfToWmfBitsFlags.EmfToWmfBitsFlagsDefault)

            For Each b In buffer
                ' Each byte becomes two uppercase hex digits, so byte 10 is written as "0A". The
                ' string is twice the buffer length.
                rtf.Append(String.Format("{0:X2}", b))
            Next

            getRtfImage = rtf.ToString()
        Finally
            ' Runs even when conversion throws, so the metafile object and its stream are always
            ' released.
            If mf IsNot Nothing Then mf.Dispose()
            If metaStream IsNot Nothing Then metaStream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts img at the caret as an embedded picture. It builds a complete RTF fragment and
    ''' assigns it to SelectedRtf.
    ''' </summary>
    Public Sub InsertImage(ByVal img As Image)
        ' Stores the RTF text to be inserted into the RichTextBox.
        Dim rtf As StringBuilder = New StringBuilder()

        ' Collapsing the selection first makes the picture go in at the caret rather than replace
        ' selected text.
        Me.SelectionLength = 0
        rtf.Append("{\rtf1\ansi\ansicpg1252\deff0\deflang1033")
        rtf.Append(GetFontTable(Me.Font))
        rtf.Append(GetImagePrefix(img))
        rtf.Append(getRtfImage(img))
        rtf.Append("}")
        Me.SelectedRtf = rtf.ToString()
    End Sub

    <DllImport("gdiplus.dll")>
    Private Shared Function GdipEmfToWmfBits(_hEmf As IntPtr, _bufferSize As UInteger, _buffer As Byte(), _mappingMode As Integer, _flags As EmfToWmfBitsFlags) As UInteger
    End Function

    ''' <summary>
    ''' Flag values for GdipEmfToWmfBits. getRtfImage passes EmfToWmfBitsFlagsDefault in both of its
    ''' calls.
    ''' </summary>
    Private Enum EmfToWmfBitsFlags
        EmfToWmfBitsFlagsDefault = &H0
        EmfToWmfBitsFlagsEmbedEmf = &H1
        EmfToWmfBitsFlagsIncludePlaceable = &H2
        EmfToWmfBitsFlagsNoXORClip = &H4
    End Enum

    Protected Overrides Sub OnLinkClicked(ByVal e As LinkClickedEventArgs)
        ' Calling the base first still raises LinkClicked to any host handlers before the link is
        ' opened here.
        MyBase.OnLinkClicked(e)
        Try
            Dim linkUri As Uri = Nothing
            If Not e.LinkText Is Nothing AndAlso IsOpenableLink(e.LinkText, linkUri) Then
                ' Any failure to start the default handler is swallowed, so a click on a link
                ' never throws out of this override.
                Process.Start(linkUri.AbsoluteUri)
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Accepts only absolute http, https, ftp and mailto URIs after trimming whitespace. A relative
    ''' text or a file-scheme link returns False and is not opened.
    ''' </summary>
    Private Shared Function IsOpenableLink(ByVal linkText As String, ByRef linkUri As Uri) As Boolean
        If Not Uri.TryCreate(linkText.Trim(), UriKind.Absolute, linkUri) Then Return False
        Dim scheme = linkUri.Scheme
        Return scheme = Uri.UriSchemeHttp OrElse scheme = Uri.UriSchemeHttps OrElse
               scheme = Uri.UriSchemeFtp OrElse scheme = Uri.UriSchemeMailto
    End Function

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
    End Sub

    ''' <summary>
    ''' Colours and sets the font of every occurrence of each search term. FindString is either a
    ''' comma-separated string or an object whose ToArray yields strings; the second case is
    ''' resolved late-bound.
    ''' </summary>
    Public Sub ApplyColorFont(FindString As Object, ApplyColor As Color?, ApplyFont As Font)
        Dim strs() As String
        If TypeOf (FindString) Is String Then
            ' Empty entries are dropped, so "error,,warn" gives the two terms "error" and "warn".
            strs = FindString.ToString().Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Else
            strs = FindString.toarray()
        End If

        ' This call and the matching one after the loop bracket all the selection changes, with
        ' wParam 0 before and 1 after. Invalidate then repaints the result once.
        modScreenSize.SendMessage(Me.Handle, 11UI, IntPtr.Zero, IntPtr.Zero)
        Me.SuspendLayout()

        For Each fs As String In strs
            Dim FoundPosition As Integer = 0
            Dim StartPosition As Integer = 0
            Do
                ' Find without MatchCase matches case-insensitively. NoHighlight stops it from
                ' selecting the match itself.
                FoundPosition = Me.Find(fs, StartPosition, RichTextBoxFinds.NoHighlight)
                If Not FoundPosition = -1 Then
                    SelectionStart = FoundPosition
                    SelectionLength = fs.Length
                    If ApplyColor.HasValue Then SelectionColor = ApplyColor.Value
                    SelectionFont = ApplyFont
                    ' Each match is selected only long enough to style it. When the method
                    ' returns, the caret sits at the start of the last match.
                    SelectionLength = 0
                    ' Searching resumes after the match, so overlapping hits are skipped. In
                    ' "aaaa", the term "aa" matches at 0 and 2 only.
                    StartPosition = FoundPosition + fs.Length
                Else
                    Exit Do
                End If
            Loop Until StartPosition >= Me.TextLength
        Next

        Me.ResumeLayout()
        modScreenSize.SendMessage(Me.Handle, 11UI, New IntPtr(1), IntPtr.Zero)
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' Returns False instead of throwing when the clipboard cannot be read.
    ''' </summary>
    Private Shared Function ClipboardHasFiles() As Boolean
        Try
            Return Clipboard.ContainsFileDropList()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Event FilesPasted(ByVal files As String())
    ''' <summary>
    ''' Returns True only after FilesPasted has been raised with at least one path. It returns False
    ''' when there is no handler, no file list, an empty list, or a clipboard error.
    ''' </summary>
    Private Function TryRaiseFilesPaste() As Boolean
        If FilesPastedEvent Is Nothing Then Return False

        Dim files As String() = Nothing
        Try
            If Clipboard.ContainsFileDropList() Then
                Dim fileCollection = Clipboard.GetFileDropList()
                If fileCollection IsNot Nothing AndAlso fileCollection.Count > 0 Then
                    ReDim files(fileCollection.Count - 1)
                    ' Copies the clipboard StringCollection into a plain array for the event
                    ' argument.
                    fileCollection.CopyTo(files, 0)
                End If
            End If
        Catch ex As Exception
            files = Nothing
        End Try

        If files Is Nothing OrElse files.Length = 0 Then Return False

        RaiseEvent FilesPasted(files)
        Return True
    End Function

    Public Event ImagePasted(ByVal img As Image)
    ''' <summary>
    ''' Raises ImagePasted with a bitmap taken from the clipboard image, or else from a single
    ''' copied file with an image extension. It returns False if neither can be loaded.
    ''' </summary>
    Private Function TryRaiseImagePaste() As Boolean
        If ImagePastedEvent Is Nothing Then Return False


        Dim pasted As Image = Nothing
        Try
            If Clipboard.ContainsImage() Then
                pasted = Clipboard.GetImage()
            ElseIf Clipboard.ContainsFileDropList() Then
                Dim files = Clipboard.GetFileDropList()
                If files.Count = 1 Then
                    Dim ext = Path.GetExtension(files.Item(0)).ToLowerInvariant()
                    If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp" Then
                        ' FileShare.ReadWrite lets the file be opened even while another process
                        ' has it open for writing.
                        Using fs As New FileStream(files.Item(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            Using tmpImage As Image = Image.FromStream(fs)
                                ' Copying into a new Bitmap lets the stream and the decoded image
                                ' be disposed without breaking the image that is passed on.
                                pasted = New Bitmap(tmpImage)
                            End Using
                        End Using
                    End If
                End If
            End If
        Catch ex As Exception
            pasted = Nothing
        End Try

        If pasted Is Nothing Then Return False

        Try
            RaiseEvent ImagePasted(pasted)
        Finally
            ' The image is disposed as soon as the handlers return, so a handler that keeps it
            ' must make its own copy.
            pasted.Dispose()
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Applies the same test as TryRaiseImagePaste without loading anything: a clipboard image, or
    ''' exactly one file with a .png, .jpg, .jpeg, .gif or .bmp extension. The two must be changed
    ''' together.
    ''' </summary>
    Private Function ClipboardHasImage() As Boolean
        Try
            If Clipboard.ContainsImage() Then Return True

            If Clipboard.ContainsFileDropList() Then
                Dim files = Clipboard.GetFileDropList()
                If files.Count = 1 Then
                    ' The extension is lower-cased, so "PHOTO.JPG" is accepted as ".jpg".
                    Dim ext = Path.GetExtension(files.Item(0)).ToLowerInvariant()
                    Return ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp"
                End If
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Intercepts Ctrl+V and Shift+Insert on an editable box so the custom paste rules apply.
    ''' Returning True marks the key as handled, so the base control does not paste as well.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        If (keyData = (Keys.Control Or Keys.V) OrElse keyData = (Keys.Shift Or Keys.Insert)) AndAlso Not [ReadOnly] Then
            ' Plain text on the clipboard goes through the same path as the menu's Paste item.
            If PasteByPlainText AndAlso Clipboard.ContainsText() Then
                mnuPaste_Click(mnuPaste, EventArgs.Empty)
                Return True
            End If

            If ImagePastedEvent IsNot Nothing AndAlso ClipboardHasImage() Then
                ' If loading the image fails, the keystroke falls through to the base handling
                ' instead of being swallowed.
                If TryRaiseImagePaste() Then Return True
            ElseIf FilesPastedEvent IsNot Nothing AndAlso ClipboardHasFiles() AndAlso TryRaiseFilesPaste() Then
                Return True
            End If
        End If

        ' Every other key, and any paste not handled above, gets the default RichTextBox
        ' behaviour.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

End Class
