Imports System.Text
Imports System.IO
Imports System.Collections.Specialized
Imports System.Drawing.Imaging

''' <summary>
''' RichTextBox with improved rich text support
''' </summary>
Partial Public Class MyRichTextBox
    Inherits RichTextBox

    Public Sub New()
        ' The selection stays highlighted while the context menu or another control has focus.
        Me.HideSelection = False
        Me.mnuRichMenu = New System.Windows.Forms.ContextMenuStrip()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToday = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTime = New System.Windows.Forms.ToolStripMenuItem()
        '
        'mnuMetaFile
        '
        Me.mnuRichMenu.Name = "mnuMetaFile"
        Me.mnuRichMenu.Size = New System.Drawing.Size(181, 58)
        '
        'mnuCopy
        '
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.Size = New System.Drawing.Size(180, 22)
        Me.mnuCopy.Text = "Copy"
        '
        'mnuPaste
        '
        Me.mnuPaste.Name = "mnuPaste"
        Me.mnuPaste.Size = New System.Drawing.Size(180, 22)
        Me.mnuPaste.Text = "Paste"
        '
        'mnuCut
        '
        Me.mnuCut.Name = "mnuCut"
        Me.mnuCut.Size = New System.Drawing.Size(180, 22)
        Me.mnuCut.Text = "Cut"
        '
        'mnuUndo
        '
        Me.mnuUndo.Name = "mnuUndo"
        Me.mnuUndo.Size = New System.Drawing.Size(180, 22)
        Me.mnuUndo.Text = "Undo"
        '
        'mnuRedo
        '
        Me.mnuRedo.Name = "mnuRedo"
        Me.mnuRedo.Size = New System.Drawing.Size(180, 22)
        Me.mnuRedo.Text = "Redo"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(177, 6)
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(180, 22)
        Me.mnuSelectAll.Text = "Select All"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "toolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(177, 6)
        '
        'mnuToday
        '
        Me.mnuToday.Name = "mnuToday"
        Me.mnuToday.Size = New System.Drawing.Size(180, 22)
        Me.mnuToday.Text = "Today's Date Stamp"
        '
        'mnuTime
        '
        Me.mnuTime.Name = "mnuTime"
        Me.mnuTime.Size = New System.Drawing.Size(180, 22)
        Me.mnuTime.Text = "Time Stamp"
        '
        'mnuRichMenu
        '
        Me.mnuRichMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopy, Me.mnuPaste, Me.mnuCut, Me.mnuUndo, Me.mnuRedo, Me.ToolStripSeparator1, Me.mnuSelectAll, Me.ToolStripSeparator2, Me.mnuToday, Me.mnuTime})
        Me.ContextMenuStrip = Me.mnuRichMenu
        AddHandler mnuRichMenu.Opening, AddressOf mnuRichMenu_Opening
    End Sub

    ''' <summary>
    ''' When this is true, Paste inserts only the clipboard's plain text and drops its
    ''' formatting.
    ''' </summary>
    Public Property PasteByPlainText As Boolean = True

    Public Property SecondTag As Object = Nothing

    Public Property FileName As String = String.Empty

    Private Sub mnuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCopy.Click
        Copy()
    End Sub

    Private Sub mnuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPaste.Click


        If PasteByPlainText Then

            Dim txt As String
            Dim startIndex = SelectionStart
            ' Clipboard.GetText returns an empty string when the clipboard holds no text, so
            ' the paste then only removes the selection.
            txt = Clipboard.GetText()

            SelectedText = txt
            ' The caret moves to the end of the inserted text. For example, a start of 5 with
            ' 3 pasted characters puts it at 8.
            SelectionStart = startIndex + txt.Length


        Else

            If SelectionLength = 0 Then
                'With no selection, pasted text takes the control's own color and font.

                SelectionColor = ForeColor
                SelectionFont = Font
                SelectionBackColor = BackColor
            End If
            ' When text is selected, the rich paste keeps the clipboard's own formatting.
            MyBase.Paste()
        End If

        ' Focus is given back to the box after the menu closes.
        Focus()
        Invalidate()

    End Sub

    Private Sub mnuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCut.Click
        Cut()
        Focus()
    End Sub

    Private Sub mnuUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUndo.Click
        Undo()
    End Sub

    Private Sub mnuRedo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRedo.Click
        Redo()
    End Sub

    Private Sub mnuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSelectAll.Click

        ' An empty box is left alone. Otherwise the whole text is selected.
        If Me.TextLength <> 0 Then
            SelectionStart = 0
            SelectionLength = TextLength
        End If
    End Sub

    Private Sub mnuToday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuToday.Click
    End Sub

    Private Sub mnuTime_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTime.Click
    End Sub


    Private Enum EmfToWmfBitsFlags
        EmfToWmfBitsFlagsDefault = &H0
        EmfToWmfBitsFlagsEmbedEmf = &H1
        EmfToWmfBitsFlagsIncludePlaceable = &H2
        EmfToWmfBitsFlagsNoXORClip = &H4
    End Enum

    Private NotInheritable Class RtfFontFamilyDef
        Public Const Unknown As String = "\fnil"
        Public Const Roman As String = "\froman"
        Public Const Swiss As String = "\fswiss"
        Public Const Modern As String = "\fmodern"
        Public Const Script As String = "\fscript"
        Public Const Decor As String = "\fdecor"
        Public Const Technical As String = "\ftech"
        Public Const BiDirect As String = "\fbidi"
    End Class


    Private Function GetFontTable(ByVal font As Font) As String

        Dim result As StringBuilder = New StringBuilder
        result.Append("{\fonttbl{\f0")
        result.Append(RtfFontFamilyDef.Roman)
        Dim rtfFamilyNames As New Specialized.HybridDictionary
        rtfFamilyNames.Add(System.Drawing.FontFamily.GenericMonospace.Name, "\fmodern")
        rtfFamilyNames.Add(System.Drawing.FontFamily.GenericSansSerif, "\fswiss")
        rtfFamilyNames.Add(System.Drawing.FontFamily.GenericSerif, "\froman")
        rtfFamilyNames.Add("Wingdings", "\ftech")
        ' Font family names that are not keys in the table fall back to the \ftech entry.
        result.Append(If(Not (rtfFamilyNames.Contains(font.FontFamily.Name)),
            rtfFamilyNames("Wingdings"), rtfFamilyNames(font.FontFamily.Name)))
        result.Append(" ")
        result.Append(font.Name)
        result.Append(";}}")
        Return result.ToString()

    End Function

    Private Function GetImagePrefix(ByVal _image As Image) As String
        Dim xDpi As Single
        Dim yDpi As Single
        Dim rtf As StringBuilder = New StringBuilder
        ' The DPI of the control's own screen is used, so the inserted picture keeps its
        ' on-screen pixel size.
        Using gr As Graphics = Me.CreateGraphics()
            xDpi = gr.DpiX
            yDpi = gr.DpiY
        End Using

        ' picw and pich are in hundredths of a millimetre (2540 per inch), and the goal sizes
        ' are in twips (1440 per inch). For example, a 192-pixel-wide image at 96 dpi gives
        ' picw 5080 and picwgoal 2880.
        Dim picw As Integer = CInt(_image.Width / xDpi * 2540)
        Dim pich As Integer = CInt(_image.Height / yDpi * 2540)
        Dim picwgoal As Integer = CInt(_image.Width / xDpi * 1440)
        Dim pichgoal As Integer = CInt(_image.Height / yDpi * 1440)

        rtf.Append("{\pict\wmetafile8")
        rtf.Append("\picw")
        rtf.Append(picw)
        rtf.Append("\pich")
        rtf.Append(pich)
        rtf.Append("\picwgoal")
        rtf.Append(picwgoal)
        rtf.Append("\pichgoal")
        rtf.Append(pichgoal)
        rtf.Append(" ")
        Return rtf.ToString()
    End Function

    Private Function getRtfImage(ByVal image As Image) As String

        Dim ms As MemoryStream = Nothing
        ' This will hold image metadata and defaults to made with DPI of the system with which this app is running. 
        Dim mf As Metafile = Nothing

        Try

            Dim result As StringBuilder = New StringBuilder
            ms = New MemoryStream()
            Using gr As Graphics = Me.CreateGraphics
                ' The control's device context is only the reference for the metafile's
                ' resolution. It is released before the Graphics is disposed, because a
                ' Graphics holding an HDC cannot be used for anything else.
                Dim hdc As IntPtr = gr.GetHdc
                mf = New Metafile(ms, hdc)
                gr.ReleaseHdc(hdc)
            End Using

            ' Manipulate Metafile
            Using g As Graphics = Graphics.FromImage(mf)
                ' The image is drawn at its own pixel size from the origin, so the metafile
                ' bounds match the image.
                g.DrawImage(image, New Rectangle(0, 0, image.Width, image.Height))
            End Using

            Dim hEmf As IntPtr = mf.GetHenhmetafile()
            ' Get size of buffer from EmftoWmfBits
            Dim bufferSize As UInteger = GdipEmfToWmfBits(hEmf, CType(0, UInteger), Nothing, 8, 0)
            ' VB array bounds are upper indexes, so size minus one gives exactly bufferSize
            ' bytes.
            Dim buffer As Byte() = New Byte(CType(bufferSize - 1, Integer)) {}
            ' Do conversion for real
            Dim convertedSize As UInteger = GdipEmfToWmfBits(hEmf, bufferSize, buffer, 8, 0)

            For Each b As Byte In buffer
                ' RTF picture data is hex text. X2 keeps the leading zero so every byte is
                ' exactly two characters, for example 10 becomes "0A".
                result.Append(String.Format("{0:X2}", b))
            Next b

            Return result.ToString

        Finally
            ' The metafile is disposed before its backing stream is closed, and both run even
            ' when the conversion throws.
            If mf IsNot Nothing Then mf.Dispose()
            If ms IsNot Nothing Then ms.Close()
        End Try
    End Function


    ''' <summary>
    ''' The selection is collapsed first so the picture goes in at the caret instead of
    ''' replacing selected text.
    ''' </summary>
    Public Sub InsertImage(ByVal img As Image)
        Dim _rtf As StringBuilder = New StringBuilder()
        Me.SelectionLength = 0
        _rtf.Append("{\rtf1\ansi\ansicpg1252\deff0\deflang1033")
        _rtf.Append(GetFontTable(Me.Font))
        _rtf.Append(GetImagePrefix(img))
        _rtf.Append(getRtfImage(img))
        _rtf.Append("}")
        Me.SelectedRtf = _rtf.ToString()
    End Sub

    Protected Overrides Sub OnLinkClicked(ByVal e As System.Windows.Forms.LinkClickedEventArgs)
        ' The base call runs first so LinkClicked subscribers are raised whether or not a link
        ' is opened here.
        MyBase.OnLinkClicked(e)

        Try

            If e.LinkText IsNot Nothing Then
                Dim target As Uri = Nothing
                ' Only absolute http, https and mailto links are started. Relative text, file
                ' paths and other schemes are ignored.
                If Uri.TryCreate(e.LinkText.Trim(), UriKind.Absolute, target) AndAlso IsOpenableLink(target) Then
                    Dim p = Process.Start(target.AbsoluteUri)
                End If
            End If

        Catch ex As Exception
            'No Action
        End Try
    End Sub

    Private Shared Function IsOpenableLink(ByVal target As Uri) As Boolean
        Return target.Scheme = Uri.UriSchemeHttp OrElse
            target.Scheme = Uri.UriSchemeHttps OrElse
            target.Scheme = Uri.UriSchemeMailto
    End Function

    Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
        MyBase.OnHandleCreated(e)

    End Sub

    Private Declare Function GdipEmfToWmfBits Lib "gdiplus.dll" (ByVal _hEmf As IntPtr, ByVal _bufferSize As UInteger, ByVal _buffer As Byte(), ByVal _mappingMode As Int32, ByVal _flags As EmfToWmfBitsFlags) As UInteger


    Public Sub ApplyColorFont(ByVal FindString As Object, ByVal ApplyColor As Color?, ByVal ApplyFont As Font)

        Dim strFindItems As String()

        If TypeOf FindString Is String Then
            ' A string holds terms separated by semicolons, and empty entries are dropped, so
            ' "a;;b" searches for "a" and "b".
            strFindItems = FindString.ToString().Split(New Char() {";"C}, StringSplitOptions.RemoveEmptyEntries)
        Else
            ' Any other argument is turned into a string array, one search term per element.
            strFindItems = CType(FindString.ToArray, String())
        End If


        ' This message is sent with 0 before the loop and with 1 after it, and the two sends
        ' must stay paired.
        Dim wpar As IntPtr = modScreenSize.SendMessage(Handle, &HB, New IntPtr(0), IntPtr.Zero)
        SuspendLayout()
        For Each strItem As String In strFindItems
            Dim pos As Integer = 0
            Dim index As Integer = -1

            'Select and apply r to all the text
            pos = 0
            index = 1
            Do

                ' With no find options the search is case-insensitive and also matches inside
                ' longer words.
                index = Find(strItem, pos, RichTextBoxFinds.None)
                If index = -1 Then Exit Do

                SelectionStart = index
                SelectionLength = strItem.Length

                SelectionColor = ApplyColor.Value
                SelectionFont = ApplyFont

                ' Collapsing the selection leaves the caret at the match instead of leaving
                ' the last match highlighted.
                SelectionLength = 0

                ' The search resumes after the whole match, so matches never overlap. For
                ' example, "aa" is found once in "aaa".
                pos = index + strItem.Length

            Loop While pos < TextLength
        Next strItem
        ResumeLayout()
        modScreenSize.SendMessage(Handle, &HB, New IntPtr(1), System.IntPtr.Zero)
        Invalidate()


    End Sub

End Class
