Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web

Public Module ChatView

    Public Const AgentAvatarUrl As String = "https://www.lanvibex.co.kr/logo.png"
    Public Const CustomerAvatarUrl As String = "https://www.lanvibex.co.kr/man.png"
    Public Const HomePageUrl As String = "https://www.lanvibex.co.kr"

    ' ── 채팅 영역 스타일시트 ──
    Private Const PageCss As String = "html,body{margin:0;padding:0;}" & vbCrLf &
        "body{background:#eef1f5;font-family:'맑은 고딕','Malgun Gothic',Gulim,sans-serif;font-size:10pt;color:#222;padding:8px 8px 14px 8px;}" & vbCrLf &
        ".row{clear:both;margin:8px 0;overflow:hidden;zoom:1;}" & vbCrLf &
        ".avatar{float:left;width:38px;height:38px;border-radius:50%;background:#fff;border:1px solid #d5dbe3;overflow:hidden;text-align:center;}" & vbCrLf &
        ".avatar img{width:38px;height:38px;border:0;}" & vbCrLf &
        ".you .body{margin-left:48px;}" & vbCrLf &
        ".me .body{text-align:right;}" & vbCrLf &
        ".name{font-size:9pt;color:#5b6573;margin:0 2px 3px 2px;}" & vbCrLf &
        ".name a{color:#3d6fa8;text-decoration:none;margin-left:6px;font-size:8.5pt;}" & vbCrLf &
        ".line{white-space:nowrap;}" & vbCrLf &
        ".bubble{display:inline-block;max-width:78%;text-align:left;padding:8px 12px;border-radius:14px;line-height:1.55;word-break:keep-all;word-wrap:break-word;overflow-wrap:break-word;white-space:normal;vertical-align:bottom;}" & vbCrLf &
        ".you .bubble{background:#fff;border:1px solid #dde3ea;border-top-left-radius:4px;}" & vbCrLf &
        ".me .bubble{background:#ffe7a3;border:1px solid #efcf74;border-top-right-radius:4px;}" & vbCrLf &
        ".time{display:inline-block;font-size:8pt;color:#8a94a3;vertical-align:bottom;margin:0 6px 2px 6px;white-space:nowrap;}" & vbCrLf &
        ".bubble a{color:#1565c0;text-decoration:underline;}" & vbCrLf &
        ".bubble img{max-width:100%;}" & vbCrLf &
        ".bubble img.pic{display:block;width:auto;height:auto;max-height:360px;margin:4px 0;border-radius:8px;border:1px solid #e1e5ea;cursor:pointer;}" & vbCrLf &
        ".notice{clear:both;text-align:center;margin:12px 0;}" & vbCrLf &
        ".notice span{display:inline-block;background:#dbe1e8;color:#4a5462;font-size:8.5pt;padding:3px 12px;border-radius:10px;line-height:1.7;}" & vbCrLf &
        ".notice a{color:#1d4ed8;font-weight:bold;text-decoration:none;margin:0 6px;}" & vbCrLf &
        ".notice a:hover{text-decoration:underline;}"

    ' ── 그림(첨부사진) 말풍선 ──
    '   그림은 원래 크기 data: URI 로 HTML 에 넣고, 가짜 주소(chatimg.invalid)의 링크로 감싼다.
    '   히스토리에 저장할 때는 data: URI 를 비우고(StripImageData), 표시할 때 되살린다(RestoreImageData).
    Private Const ChatImageHost As String = "chatimg.invalid"

    ' 모아 보내기 파일 안내문 식별 표식
    Private Const FileNoticeMarker As String = ChrW(1) & "file|"
    ' 안내문의 파일 열기·폴더 열기 링크에 쓰는 가짜 주소
    Private Const ChatFileHost As String = "chatfile.invalid"

    ''' <summary>
    ''' Default hint that StyleChatInput hands to InputPainter, which draws it only while the box is
    ''' empty. The embedded vbCrLf splits it over two lines, and the painter draws it with
    ''' WordBreak.
    ''' </summary>
    Public Const DefaultInputHint As String = "메시지를 입력하고 Enter 를 누르세요" & vbCrLf & "줄바꿈은 Shift+Enter"

    ' 대화창 기본 배경색
    Private Const DefaultBack As String = "#EEF1F5"

    ' 어두운 테마 사용 중 여부 — 메뉴(StyleMenu)와 버튼(PaintPillShape)이
    '  이 값을 같이 보고 밝은/어두운 색을 고른다.
    Public Property MenuDark As Boolean

    ' 메뉴 렌더러 — 한 번 만들어 두고 같은 객체를 돌려쓴다.
    Private mMenuRenderer As ModernMenuRenderer

    ' ── 맑은 고딕 폰트 (재사용, Dispose 안 함: 앱 수명 동안 유지) ──
    Private mChatInputFont As Font              ' 입력칸 공유 (11pt, 맑은 고딕)
    ''' <summary>
    ''' Cached by InputFont. It stays Nothing when the requested family is not installed, so
    ''' InputFont tries again on the next call.
    ''' </summary>
    Private mInputFont As Font

    ''' <summary>
    ''' Used only by RoundMenuCorners. The value is passed ByRef with a size of 4, the byte size of
    ''' Integer, and the returned result code is never checked.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

    ''' <summary>
    ''' The body is left empty on purpose, because AppendHtml adds every row later. The
    ''' X-UA-Compatible IE=edge meta asks the WebBrowser engine for its newest document mode, which
    ''' the stylesheet's border-radius and inline-block rules depend on.
    ''' </summary>
    Public Function BuildChatPage() As String
        Return "<!DOCTYPE html>" & vbCrLf &
               "<html><head>" & vbCrLf &
               "<meta http-equiv=""X-UA-Compatible"" content=""IE=edge"">" & vbCrLf &
               "<meta charset=""utf-8"">" & vbCrLf &
               "<title>엔택스CS 상담내용</title>" & vbCrLf &
               "<style type=""text/css"">" & vbCrLf & PageCss & vbCrLf & "</style>" & vbCrLf &
               "</head><body></body></html>"
    End Function

    ' ── 말풍선 한 줄 HTML 만들기 ──
    '   상대(isMine=False): 아바타 + 말풍선 + 시간
    '   나(isMine=True): 시간 + 말풍선, 아바타 없음
    '   msgHtml 은 이미 HTML 로 완성된 본문
    '   avatarUrl: 상대 쪽 아바타 이미지 주소. 비우면 아바타 칸을 비워둔다.
    '   extraNameHtml: 이름 줄 끝에 붙일 원본 HTML 조각
    Public Function BuildBubble(isMine As Boolean, talker As String, msgHtml As String,
                                Optional avatarUrl As String = "", Optional extraNameHtml As String = "") As String
        ' Builds one row as div.row > (optional div.avatar) + div.body > div.name + div.line,
        ' matching the selectors in PageCss.
        Dim sb As New Text.StringBuilder()
        ' The timestamp is taken when the HTML is built, not when the message was sent. It uses
        ' the current culture's short time format.
        Dim timeText As String = HttpUtility.HtmlEncode(Now.ToShortTimeString())
        Dim bubble As String = "<div class=""bubble"">" & msgHtml & "</div>"
        Dim time As String = "<span class=""time"">" & timeText & "</span>"

        ' The "me" or "you" class chooses the side: .me right-aligns the body, and .you leaves a
        ' 48px margin for the avatar.
        sb.Append("<div class=""row " & If(isMine, "me", "you") & """>")
        ' Only the other party's rows get an avatar column. The user's own rows have none.
        If isMine = False Then
            sb.Append("<div class=""avatar"">")
            ' In VB a string compared with Nothing is treated as "", so both Nothing and an empty
            ' string skip the img and leave an empty avatar circle.
            If avatarUrl <> Nothing Then
                ' If the image fails to load, onerror hides it so that only the round frame
                ' remains.
                sb.Append("<img src=""" & HttpUtility.HtmlAttributeEncode(avatarUrl) & """" & " onerror=""this.style.display='none'"">")
            End If
            sb.Append("</div>")
        End If
        sb.Append("<div class=""body"">")
        ' The talker name is trimmed and encoded, and Nothing becomes empty. extraNameHtml is
        ' appended raw, so the caller owns its markup.
        sb.Append("<div class=""name"">" & HttpUtility.HtmlEncode(If(talker, "").Trim()) & extraNameHtml & "</div>")
        sb.Append("<div class=""line"">")
        ' For the user's own right-aligned row the time comes first, so it sits left of the
        ' bubble. For the other party's row it follows the bubble.
        If isMine Then
            sb.Append(time & bubble)
        Else
            sb.Append(bubble & time)
        End If
        ' Closes div.line, div.body and div.row in that order.
        sb.Append("</div></div></div>")
        Return sb.ToString()
    End Function

    ' ── 그림 말풍선 HTML ──
    '   파일을 원래 크기 data: URI 로 넣어 보여주고, 가짜 주소 chatimg.invalid/ 링크로 감싼다
    '   (클릭은 HandleNavigating 에서 OpenChatImage 로).
    Public Function ImageHtml(path As String) As String
        ' Any failure here, such as a missing or locked file or a path error, falls to the Catch.
        ' That branch returns the encoded error text as the bubble body.
        Try
            ' The whole file is read and base64-encoded at its original size, with no scaling, so
            ' the HTML grows by about a third. A 300 KB picture becomes roughly 400 KB of text.
            Dim bytes() As Byte = IO.File.ReadAllBytes(path)
            Dim ext As String = IO.Path.GetExtension(path).ToLowerInvariant()
            ' Only .png, .gif and .bmp get their own MIME type. Every other extension, including
            ' .jpg, .jpeg and .webp, is labelled image/jpeg.
            Dim mime As String = If(ext = ".png", "image/png", If(ext = ".gif", "image/gif",
                                 If(ext = ".bmp", "image/bmp", "image/jpeg")))
            ' Only the bare file name goes into the link. OpenChatImage and RestoreImageData later
            ' look that name up in the chat image folder.
            Dim name As String = IO.Path.GetFileName(path)
            ' The onload handler scrolls to the bottom again once the picture is decoded. The row
            ' was scrolled into view before the image had any height, so without it the new
            ' picture could sit partly below the view.
            Dim imgTag As String = "<img class=""pic"" src=""data:" & mime & ";base64," & Convert.ToBase64String(bytes) &
                "" & """" & " alt=""그림""" &
                " onload=""window.scrollTo(0,Math.max(document.documentElement.scrollHeight,document.body.scrollHeight))"">"
            ' The .invalid host never resolves, so the click only reaches HandleNavigating. The
            ' name is escaped for the path, so "a b.png" becomes "a%20b.png".
            ImageHtml = "<a href=""https://" & ChatImageHost & "/" & Uri.EscapeDataString(name) &
                "" & """" & " title=""누르면 크게 봅니다"">" & imgTag & "</a>"
        Catch ex As Exception
            ' The error message is encoded, so it shows as plain text inside the bubble.
            ImageHtml = HttpUtility.HtmlEncode("[그림을 표시할 수 없습니다] " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Layout is marker + path + "|" + text. BuildNotice splits at the first "|", so the display
    ''' text may contain "|" but the path may not. For example ("3 files", "C:\R\a.zip") gives
    ''' marker &amp; "C:\R\a.zip|3 files".
    ''' </summary>
    Public Function FileNoticeText(text As String, path As String) As String
        Return FileNoticeMarker & path & "|" & text
    End Function

    '   안내문 표시: 기본은 회색 한 줄짜리 배지(.notice 스타일), 모아 보내기 파일 안내문은
    '   받은 파일을 바로 여는 열기·폴더 링크를 단 배지로 대신한다(클릭은 HandleNavigating → OpenReceivedFile).
    Public Function BuildNotice(text As String) As String
        ' The comparison is ordinal, so the U+0001 marker must match exactly. Ordinary notices
        ' never reach the link branch.
        If text IsNot Nothing AndAlso text.StartsWith(FileNoticeMarker, StringComparison.Ordinal) Then
            Dim body As String = text.Substring(FileNoticeMarker.Length)
            Dim sep As Integer = body.IndexOf("|"c)
            ' sep > 0 requires a non-empty path. A marked text with no "|" at all keeps its full
            ' text, marker included, for the plain badge below.
            If sep > 0 Then
                Dim fullPath As String = body.Substring(0, sep)
                Dim display As String = body.Substring(sep + 1)
                ' Links are offered only for files inside the receive folder. The link carries the
                ' path relative to that folder, never the absolute path.
                Dim rel As String = RelativeToReceiveFolder(fullPath)
                If rel IsNot Nothing Then
                    ' EscapeDataString also escapes the backslash. For example "sub\a.zip" becomes
                    ' "sub%5Ca.zip", which HandleNavigating unescapes from the f= query value.
                    Dim e As String = Uri.EscapeDataString(rel)
                    Return "<div class=""notice""><span>" & HttpUtility.HtmlEncode(display) &
                        "<br><a href=""https://" & ChatFileHost & "/open?f=" & e & """>파일 열기</a>" &
                        "<a href=""https://" & ChatFileHost & "/folder?f=" & e & """>폴더 열기</a></span></div>"
                End If
                ' If the path lies outside the receive folder, only the display text is shown and
                ' the path is dropped.
                text = display
            End If
        End If
        ' Plain notices and file notices without links both end here with fully encoded text.
        Return "<div class=""notice""><span>" & HttpUtility.HtmlEncode(text) & "</span></div>"
    End Function

    ' 절대 경로를 받은파일 폴더 기준 상대경로로 환산. 폴더 바깥이면 Nothing(그냥 문구만).
    Private Function RelativeToReceiveFolder(p As String) As String
        ' Any exception, whether from the folder lookup or from an invalid path, falls through to
        ' return Nothing.
        Try
            ' The trailing backslash stops a sibling folder from matching by prefix. With root
            ' "C:\Recv\", the path "C:\Recv2\x" is rejected.
            Dim root As String = IO.Path.GetFullPath(FileTransfer.GetReceiveFolder()).TrimEnd("\"c) & "\"
            ' GetFullPath resolves ".." segments first, so "C:\Recv\..\Other\a" is compared as
            ' "C:\Other\a".
            Dim full As String = IO.Path.GetFullPath(p)
            If full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then
                ' For example, root "C:\Recv\" and file "C:\Recv\sub\a.txt" give "sub\a.txt".
                Return full.Substring(root.Length)
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ' 안내문의 열기·폴더 링크 클릭 — 상대경로(rel)를 받은파일 폴더에 붙여 그 파일을 연다.
    '  폴더 벗어남·파일 없음을 막아 오동작을 피한다.
    Private Sub OpenReceivedFile(action As String, rel As String)
        ' Every failure, including a Process.Start failure, is swallowed without a message, except
        ' the missing-file case below.
        Try
            If String.IsNullOrEmpty(rel) Then Return
            ' ".." and rooted paths are rejected before combining, because Path.Combine drops the
            ' root when its second argument is rooted.
            If rel.Contains("..") OrElse IO.Path.IsPathRooted(rel) Then Return
            Dim root As String = IO.Path.GetFullPath(FileTransfer.GetReceiveFolder()).TrimEnd("\"c) & "\"
            Dim full As String = IO.Path.GetFullPath(IO.Path.Combine(root, rel))
            ' The prefix is checked again after normalisation, with the same trailing-backslash
            ' rule as RelativeToReceiveFolder.
            If Not full.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return
            ' A file that was moved or deleted after the notice was shown produces an information
            ' box that shows the resolved full path.
            If Not IO.File.Exists(full) Then
                MessageBox.Show("파일이 없습니다. (지웠거나 옮겼을 수 있습니다)" & vbCrLf & full,
                                "파일 열기", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The action is the lowercased URL path. "folder" opens Explorer with the file
            ' selected, and any other value opens the file with its associated program.
            If action = "folder" Then
                Process.Start("explorer.exe", "/select,""" & full & """")
            Else
                Process.Start(New ProcessStartInfo(full) With {.UseShellExecute = True})
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' ── 홈페이지 링크 HTML ──
    Public Function HomeLinkHtml() As String
        ' A fixed anchor. When clicked, HandleNavigating passes it to OpenExternal because it is
        ' https.
        Return "<a href=""https://www.lanvibex.co.kr"">www.lanvibex.co.kr</a>"
    End Function

    ' ── 메시지 문자열을 말풍선 본문 HTML 로 변환 ──
    '   1) 순수 텍스트: 인코딩 후 URL 을 링크로 자동 감지, 줄바꿈을 <br> 로 옮김
    '   2) 이미 완성된 HTML 조각: 그대로 사용
    Public Function MessageToHtml(msg As String) As String
        ' Both Nothing and "" give an empty body.
        If String.IsNullOrEmpty(msg) Then Return ""

        ' The message is used verbatim only when the whole trimmed message is one allow-listed
        ' fragment. Anything else is treated as text.
        If LooksLikeHtml(msg) Then Return msg

        ' Encoding happens before Linkify, so links are found in encoded text. This is why UrlChar
        ' refuses to run into &quot;, &lt;, &gt; or &#39;.
        Dim html As String = Linkify(HttpUtility.HtmlEncode(msg))

        ' All line breaks are first normalised to LF and then become <br>. Each pair of spaces
        ' becomes two &nbsp; so that runs of spaces are not collapsed. For example "a   b" (three
        ' spaces) becomes "a&nbsp;&nbsp; b".
        Return html.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, "<br>" & vbCrLf).Replace("  ", "&nbsp;&nbsp;")
    End Function

    ''' <summary>
    ''' Prefixes that the receiving side would read as commands. SplitForSend matches them
    ''' case-insensitively, and only at the start of each piece.
    ''' </summary>
    Private ReadOnly ReservedPrefixes() As String = {"end:", "cmd:", "changeagent:", "connectfrom:", "newsize:", "ftx:", "reboot:", "cmdfail:"}

    ' 보내기 직전 점검 — 긴 글이면 maxLen 자씩 쪼개 넘김.
    Public Function SplitForSend(text As String, Optional maxLen As Integer = 600) As List(Of String)
        ' Returns pieces in order. Joining them gives back the original text, apart from any
        ' zero-width spaces added below.
        Dim parts As New List(Of String)
        ' Empty or whitespace-only input yields an empty list, so the caller sends nothing.
        If String.IsNullOrEmpty(text) OrElse text.Trim().Length = 0 Then Return parts
        Dim i As Integer = 0
        Do While i < text.Length
            ' The length is counted in UTF-16 code units, not in characters as the user sees them.
            Dim take As Integer = Math.Min(maxLen, text.Length - i)
            ' This avoids splitting a surrogate pair. If unit 600 of a piece is the high half of
            ' an emoji, the piece ends at 599 and the emoji starts the next piece.
            If i + take < text.Length AndAlso Char.IsHighSurrogate(text(i + take - 1)) Then take -= 1
            Dim piece As String = text.Substring(i, take)
            i += take
            If piece.Length = 0 Then Continue Do
            ' 예약 명령이 조각 첫머리로 오면 앞에 보이지 않는 문자를
            '   붙여 예약 명령으로 해석되지 않게 한다.
            For Each kw In ReservedPrefixes
                ' Only the start of each piece is checked. With 1300 units and maxLen 600, the
                ' pieces are 600, 600 and 100. If the second piece begins with "cmd:", it gains
                ' U+200B and becomes 601 units long.
                If piece.StartsWith(kw, StringComparison.OrdinalIgnoreCase) Then
                    piece = ChrW(&H200B) & piece
                    Exit For
                End If
            Next
            ' Pieces are not trimmed, so leading spaces and line breaks at a cut stay where they
            ' were.
            parts.Add(piece)
        Loop
        Return parts
    End Function

    ' ── data: URI 제거 (히스토리 저장 경량화) ──
    '   표시 전(RestoreImageData)에 다시 원래 그림으로 되살린다.
    Private ReadOnly DataUriRegex As New Regex("src=""data:[^""]*""", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Nothing and "" are returned unchanged.
    ''' </summary>
    Public Function StripImageData(html As String) As String
        If String.IsNullOrEmpty(html) Then Return html
        ' Every data: src is replaced with an empty src plus an alt placeholder. The surrounding
        ' chatimg.invalid link is kept, and RestoreImageData keys on it. A data: image that has no
        ' such link cannot be refilled later.
        Return DataUriRegex.Replace(html, "src="""" alt=""[그림]""")
    End Function

    ' ── 가짜 주소 안의 그림을 저장해둔 파일에서 다시 data: URI 로 되살림 ──
    Private ReadOnly StrippedImgRegex As New Regex("(<a\b[^>]*?chatimg\.invalid/([^""'\s>]+)[^>]*>\s*<img\b[^>]*?)src=(""""|'')", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Refills images that StripImageData emptied, using the file named in the enclosing fake-host
    ''' link. Images whose file is gone keep their empty src.
    ''' </summary>
    Public Function RestoreImageData(html As String) As String
        ' This cheap check skips both the folder lookup and the regex for messages that have no
        ' image links.
        If String.IsNullOrEmpty(html) OrElse html.IndexOf(ChatImageHost, StringComparison.OrdinalIgnoreCase) < 0 Then Return html
        Dim base As String
        Try
            ' If the chat image folder cannot be determined, the HTML is returned untouched.
            base = FileTransfer.GetChatImageFolder()
        Catch ex As Exception
            Return html
        End Try
        ' Group 1 is everything from "<a" up to just before src=, and group 2 is the escaped name
        ' after the host. Only an img directly inside the anchor (separated only by whitespace)
        ' with src="" or src='' matches. For example, href ".../a%20b.png" gives group 2
        ' "a%20b.png".
        Return StrippedImgRegex.Replace(html, Function(m)
            Try
                ' After unescaping, GetFileName drops any folder part, so "..%5Cx.png" becomes
                ' "..\x.png" and then just "x.png" inside the image folder.
                Dim name As String = IO.Path.GetFileName(Uri.UnescapeDataString(m.Groups(2).Value))
                If String.IsNullOrEmpty(name) Then Return m.Value
                Dim path As String = IO.Path.Combine(base, name)
                ' A missing file returns the match unchanged, leaving the empty src and the
                ' placeholder alt.
                If Not IO.File.Exists(path) Then Return m.Value
                ' The same extension-to-MIME mapping as ImageHtml, with image/jpeg as the
                ' fallback.
                Dim ext As String = IO.Path.GetExtension(path).ToLowerInvariant()
                Dim mime As String = If(ext = ".png", "image/png", If(ext = ".gif", "image/gif",
                                     If(ext = ".bmp", "image/bmp", "image/jpeg")))
                Dim bytes() As Byte = IO.File.ReadAllBytes(path)
                ' Only the part through the old src="" is replaced. The remaining attributes of
                ' the img tag follow the match untouched.
                Return m.Groups(1).Value & "src=""data:" & mime & ";base64," & Convert.ToBase64String(bytes) & """"
            Catch ex As Exception
                ' A failure on one image leaves only that image unchanged. The other matches are
                ' still restored.
                Return m.Value
            End Try
        End Function)
    End Function

    ' ── 허용한 태그·속성·링크만 쓴 완성된 HTML 조각인지 판별 ──
    '   목록 밖의 태그나 속성, http(s)·mailto·# 로 시작하지 않는 href·src 가 있으면 글자로 보인다.
    Private ReadOnly UnsafeHtmlRegex As New Regex("<(?>\s*/?\s*)(?!(?:a|b|i|u|s|em|strong|small|big|sub|sup|br|hr|p|div|span|font|img|ul|ol|li|table|thead|tbody|tr|td|th|center|blockquote|pre|code|h[1-6])[\s/>])[^\s>]" &
        "|[\s/""'`](?!(?:href|src|title|alt|class|color|size|face|width|height|align|valign|border|colspan|rowspan|target)\s*=)[a-z][\w:-]*\s*=" &
        "|\b(?:href|src)\s*=\s*(?![""']?\s*(?:https?://|mailto:|#))|\bon\w+\s*=|javascript:|vbscript:|expression\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' UnsafeHtmlRegex matches in four cases: a tag name outside the allow-list, an attribute name
    ''' outside the allow-list, an href or src not starting with http(s)://, mailto: or #, or any
    ''' on* handler, javascript:, vbscript: or expression(. Any match makes the message plain text.
    ''' </summary>
    Private Function LooksLikeHtml(str As String) As Boolean
        ' Only CRLF pairs are removed before testing. A lone CR or LF stays.
        Dim t As String = str.Replace(vbCrLf, "").Trim()
        ' A string of one character or less, such as ">", is never HTML.
        If t.Length <= 1 Then Return False
        ' The whole message must be wrapped in angle brackets. "hi <b>x</b>" fails here and is
        ' encoded as text.
        If Not (t.StartsWith("<") AndAlso t.EndsWith(">")) Then Return False
        Return Not UnsafeHtmlRegex.IsMatch(t)
    End Function

    ' 주소 한 글자: 공백·꺾쇠·따옴표가 아니고, 인코딩된 따옴표·꺾쇠(&quot; &lt; &gt; &#39;)의 시작도 아니다.
    Private Const UrlChar As String = "(?:(?!&(?:quot|lt|gt|#39);)[^\s<>""'])"
    Private ReadOnly UrlRegex As New Regex("(?<url>(?:https?://|www\.)" & UrlChar & "+|(?<![\w@./-])[a-z0-9][a-z0-9-]*(?:\.[a-z0-9-]+)*\.(?:co\.kr|or\.kr|go\.kr|ne\.kr|re\.kr|com|net|org|kr|io)(?:/" & UrlChar & "*)?)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' Tested against the decoded href with its fragment removed. An optional query string is
    ''' allowed after the extension, so "a.png?w=1" still counts as an image.
    ''' </summary>
    Private ReadOnly ImageExtRegex As New Regex("\.(png|jpe?g|gif|bmp|webp)(\?[^\s]*)?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    ''' <summary>
    ''' The input is already HTML-encoded. The output wraps each match in an anchor, or in an anchor
    ''' around an inline image.
    ''' </summary>
    Private Function Linkify(encoded As String) As String
        Return UrlRegex.Replace(encoded, Function(m)
            Dim u As String = m.Groups("url").Value
            Dim trail As String = ""
            While u.Length > 0 AndAlso ".,;:!?)]}".IndexOf(u(u.Length - 1)) >= 0
                trail = u(u.Length - 1) & trail
                u = u.Substring(0, u.Length - 1)
            End While
            If u.Length = 0 Then Return m.Value
            Dim href As String = u
            If Not href.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then href = "http://" & href
            ' Entities are decoded only for the extension test. For example "a.png?x=1&amp;y=2" is
            ' tested as "a.png?x=1&y=2" and "b.gif#top" as "b.gif". The href itself stays encoded,
            ' which is correct inside an attribute.
            Dim decoded As String = HttpUtility.HtmlDecode(href)
            Dim hash As Integer = decoded.IndexOf("#"c)
            If hash >= 0 Then decoded = decoded.Substring(0, hash)
            If ImageExtRegex.IsMatch(decoded) Then
                ' Image addresses are shown inline, with the same scroll-on-load handler as
                ' ImageHtml. The alt reuses the already-encoded visible text.
                Return "<a href=""" & href & """ title=""클릭하면 크게 봅니다""><img class=""pic"" src=""" & href & """ alt=""" & u & """" & " onload=""window.scrollTo(0,Math.max(document.documentElement.scrollHeight,document.body.scrollHeight))""></a>" & trail
            Else
                ' Other addresses become ordinary anchors. Clicking one goes through
                ' HandleNavigating to OpenExternal.
                Return "<a href=""" & href & """>" & u & "</a>" & trail
            End If
        End Function)
    End Function

    ' ── 문서 로드 대기 ──
    Public Function WaitReady(web As WebBrowser, Optional timeoutMs As Integer = 3000) As Boolean
        ' A null browser counts as not ready at once.
        If web Is Nothing Then Return False
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Polls every 10 ms until the document is complete with a body, or until timeoutMs passes.
        ' DoEvents lets the browser finish loading on the UI thread, but it also lets other queued
        ' UI events run re-entrantly during the wait.
        Do While (web.ReadyState <> WebBrowserReadyState.Complete OrElse web.Document Is Nothing OrElse web.Document.Body Is Nothing) AndAlso sw.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
        ' The result depends only on whether a body exists, not on ReadyState. A document that is
        ' still loading but already has a body counts as ready after the timeout.
        Return (web.Document IsNot Nothing AndAlso web.Document.Body IsNot Nothing)
    End Function

    ' ── 말풍선 한 개 덧붙이고 맨아래로 스크롤 ──
    Public Sub AppendHtml(web As WebBrowser, html As String)
        ' If no body appears within the default 3 seconds, the message is silently dropped.
        If Not WaitReady(web) Then Return
        Dim doc As HtmlDocument = web.Document
        ' Each call adds its own wrapper div, so the body grows by one child per message.
        Dim div As HtmlElement = doc.CreateElement("div")
        div.InnerHtml = html
        doc.Body.AppendChild(div)
        ' The new div is passed on so that ScrollToBottom can first scroll it into view.
        ScrollToBottom(web, div)
    End Sub

    ' ── 맨아래로 스크롤: 덧붙인 요소 scrollIntoView → <html>/Body 스크롤영역 높이 중 큰 값으로 window.scrollTo ──
    Public Sub ScrollToBottom(web As WebBrowser, Optional lastElement As HtmlElement = Nothing)
        ' Errors such as a missing document are ignored, since scrolling is cosmetic.
        Try
            ' ScrollIntoView(False) aligns the element's bottom edge with the view.
            If lastElement IsNot Nothing Then lastElement.ScrollIntoView(False)
            Dim doc As HtmlDocument = web.Document
            ' Uses the larger of the body and <html> scroll heights. Depending on the document
            ' mode, either element can be the one that scrolls.
            Dim y As Integer = doc.Body.ScrollRectangle.Height
            Dim htmlEls As HtmlElementCollection = doc.GetElementsByTagName("html")
            If htmlEls.Count > 0 Then y = Math.Max(y, htmlEls(0).ScrollRectangle.Height)
            doc.Window.ScrollTo(0, y)
        Catch ex As Exception
        End Try
    End Sub

    ' ── 대화창 안의 탐색을 막고 직접 처리한다 ──
    '   onFileDrop: 파일이 대화창으로 끌려 들어오면 "file://..." 주소로 옴 → 막고 그 파일 경로로 콜백.
    '    Nothing 이면 파일 드롭은 막기만.
    Public Sub HandleNavigating(e As WebBrowserNavigatingEventArgs, Optional onFileDrop As Action(Of String()) = Nothing)
        ' A navigation without a URL is left alone.
        If e.Url Is Nothing Then Return
        Dim url As String = e.Url.ToString()
        ' about: navigations, such as loading the initial blank page, are allowed through.
        If url.StartsWith("about:", StringComparison.OrdinalIgnoreCase) Then Return
        ' Everything else is cancelled, so the chat page is never replaced by another document.
        e.Cancel = True
        If e.Url.IsFile Then
            If onFileDrop IsNot Nothing Then onFileDrop(New String() {e.Url.LocalPath})
        ElseIf String.Equals(e.Url.Host, ChatImageHost, StringComparison.OrdinalIgnoreCase) Then
            ' ── 그림말풍선을 클릭 — 이 PC에 저장해둔 원본 파일을 연다 ──
            OpenChatImage(Uri.UnescapeDataString(e.Url.AbsolutePath.TrimStart("/"c)))
        ElseIf String.Equals(e.Url.Host, ChatFileHost, StringComparison.OrdinalIgnoreCase) Then
            ' ── 안내문의 열기·폴더 링크 클릭 — 상대경로로 받은파일 폴더 안의 파일을 연다 ──
            Dim act As String = e.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
            ' If no f= parameter is present, rel stays Nothing and OpenReceivedFile returns at
            ' once.
            Dim rel As String = Nothing
            ' The query is split manually on "&". If f= appears more than once, the last value
            ' wins.
            For Each part In e.Url.Query.TrimStart("?"c).Split("&"c)
                If part.StartsWith("f=", StringComparison.OrdinalIgnoreCase) Then rel = Uri.UnescapeDataString(part.Substring(2))
            Next
            ' act is "open" or "folder" from the link path built by BuildNotice.
            OpenReceivedFile(act, rel)
        Else
            ' Any other host is handed to OpenExternal, which starts only http, https and mailto
            ' addresses.
            OpenExternal(url)
        End If
    End Sub

    ' ── NewWindow(팝업창): 막고, 활성 링크 주소는 외부 브라우저로 연다 ──
    Public Sub HandleNewWindow(web As WebBrowser, e As System.ComponentModel.CancelEventArgs)
        ' The popup is always cancelled first. The event carries no target address, so the code
        ' works out the link from the focused element.
        e.Cancel = True
        Try
            ' Walks up from the focused element to the nearest anchor. If there is none, nothing
            ' is opened.
            Dim el As HtmlElement = web.Document.ActiveElement
            While el IsNot Nothing AndAlso Not String.Equals(el.TagName, "A", StringComparison.OrdinalIgnoreCase)
                el = el.Parent
            End While
            If el IsNot Nothing Then OpenExternal(el.GetAttribute("href"))
        Catch ex As Exception
        End Try
    End Sub

    ' ── 둥근 알약 버튼: 색/그라디언트/경계선은 PaintPillShape 가 그린다.
    Private ReadOnly PillInk As Color = Color.FromArgb(51, 65, 85)        ' slate-700 (기본 글자색)
    ''' <summary>
    ''' Edge colour of a light, non-primary pill at rest. PillInk is its text colour.
    ''' </summary>
    Private ReadOnly PillBorder As Color = Color.FromArgb(215, 222, 232)  ' 옅은 중립 경계선

    ''' <summary>
    ''' Mutable state for one button. The mouse handlers attached in MakePill update it, and
    ''' PaintPill reads it on every paint.
    ''' </summary>
    Private Class PillState
        Public Primary As Boolean   ' 파란 채움 알약인가
        Public Hover As Boolean
        Public Down As Boolean
    End Class
    ''' <summary>
    ''' A weak-keyed table, so state entries do not keep disposed buttons alive. MakePill also uses
    ''' it to tell whether a button already has its handlers.
    ''' </summary>
    Private ReadOnly mPills As New Runtime.CompilerServices.ConditionalWeakTable(Of System.Windows.Forms.ButtonBase, PillState)

    ' 자동으로 숨긴 툴스트립 항목, 줄 맞춤 중인 툴스트립, 우클릭 메뉴를 연결한 브라우저별 문서.
    Private ReadOnly mAutoHidden As New HashSet(Of ToolStripItem)
    ''' <summary>
    ''' Re-entrancy guard. FitPillToolStripRows changes Height, which raises Resize, which would
    ''' call it again.
    ''' </summary>
    Private ReadOnly mFlowBusy As New HashSet(Of ToolStrip)
    ''' <summary>
    ''' Maps each browser to the DOM document it was last hooked to. The keys also form the list of
    ''' browsers that SetBackColor repaints.
    ''' </summary>
    Private ReadOnly mImgMenuDocs As New Dictionary(Of WebBrowser, Object)
    ''' <summary>
    ''' Parallel to BackHexes by index. ShowBackColorMenu pairs name i with colour i.
    ''' </summary>
    Private ReadOnly BackNames() As String = {"하늘색", "민트", "연두", "레몬", "살구", "복숭아", "분홍", "라벤더", "연보라", "연회색"}
    ''' <summary>
    ''' Also used as the default custom-colour list in PickCustomBackColor when none has been
    ''' stored.
    ''' </summary>
    Private ReadOnly BackHexes() As String = {"#E3F2FD", "#E0F5EE", "#EDF6E1", "#FFF8D9", "#FFEEDD", "#FDE6E3", "#FCE4EF", "#EFE7FA", "#E6E9F7", "#F1F3F5"}

    ' 알약 폰트 캐시 (크기·굵기별)
    Private ReadOnly mPillFonts As New Dictionary(Of String, Font)
    ''' <summary>
    ''' The cache key is the size text plus "b" for bold, so 9.5 bold gives "9.5b" (or "9,5b" under
    ''' a comma-decimal culture). Cached fonts are never disposed. If construction throws, the
    ''' message box font is cached under that key instead.
    ''' </summary>
    Friend Function PillFont(Optional size As Single = 9, Optional bold As Boolean = False) As Font
        Dim k As String = size.ToString() & If(bold, "b", "")
        Dim f As Font = Nothing
        If mPillFonts.TryGetValue(k, f) Then Return f
        Try
            f = New Font("맑은 고딕", size, If(bold, FontStyle.Bold, FontStyle.Regular))
        Catch ex As Exception
            f = SystemFonts.MessageBoxFont
        End Try
        mPillFonts(k) = f
        Return f
    End Function

    ' 버튼을 알약 스타일로. 체크/옵션은 글꼴과 글자색만 맞춘다.
    '  Primary=파란색 채움(주 행동 버튼), 그 외(기본)=회색 중립.
    Public Sub MakePill(b As ButtonBase, Optional primary As Boolean = False, Optional fitText As Boolean = True, Optional fontSize As Single = 9)
        ' All failures inside are swallowed, which leaves the button with whatever styling was
        ' applied before the error.
        If b Is Nothing Then Return
        Try
            ' Check boxes and radio buttons keep their normal painting and get only the font and
            ' text colour.
            If TypeOf b Is CheckBox OrElse TypeOf b Is RadioButton Then
                b.Font = PillFont(Math.Max(9, fontSize))
                b.ForeColor = Color.FromArgb(55, 65, 81)
                Return
            End If
            Dim btn As System.Windows.Forms.Button = TryCast(b, System.Windows.Forms.Button)
            If btn IsNot Nothing Then
                ' Turning UseVisualStyleBackColor off stops the theme background from replacing
                ' the custom paint.
                btn.UseVisualStyleBackColor = False
            End If

            ' Sizes below 9 pt are raised to 9.
            Dim ft As Font = PillFont(Math.Max(9, fontSize))
            b.FlatStyle = FlatStyle.Flat
            b.FlatAppearance.BorderSize = 0
            b.Font = ft
            b.Cursor = Cursors.Hand
            If fitText Then
                ' Width is the text width plus 28 px, with a minimum of 56, and height is fixed at
                ' 28. Text measuring 40 px gives 68, and text measuring 20 px gives 48, which is
                ' raised to 56.
                Dim needed As Integer = TextRenderer.MeasureText(b.Text, ft).Width + 28
                b.Size = New Size(Math.Max(56, needed), 28)
            End If

            Dim st As PillState = Nothing
            ' A button that is already a pill only updates Primary and repaints. Adding the
            ' handlers a second time would make every event fire twice.
            If mPills.TryGetValue(b, st) Then
                st.Primary = primary
                b.Invalidate()
                Return
            End If
            st = New PillState With {.Primary = primary}
            mPills.Add(b, st)
            ' The mouse handlers only flip flags and invalidate. All drawing happens in the Paint
            ' handler below.
            AddHandler b.MouseEnter, Sub()
                                         st.Hover = True
                                         b.Invalidate()
                                     End Sub
            ' Leaving also clears Down, so dragging out while pressed does not leave the pill
            ' drawn pressed.
            AddHandler b.MouseLeave, Sub()
                                         st.Hover = False
                                         st.Down = False
                                         b.Invalidate()
                                     End Sub
            AddHandler b.MouseDown, Sub()
                                        st.Down = True
                                        b.Invalidate()
                                    End Sub
            AddHandler b.MouseUp, Sub()
                                      st.Down = False
                                      b.Invalidate()
                                  End Sub
            ' The Paint handler draws over the whole client area after the control's own flat
            ' painting.
            AddHandler b.Paint, Sub(s, e) PaintPill(b, st, e.Graphics)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PaintPill(b As ButtonBase, st As PillState, g As Graphics)
        ' 둥근 모서리 바깥은 불투명한 부모 색으로 채워진다.
        Dim area As Color = ChatComposer.AreaBack
        ' Walks up to the first ancestor with a fully opaque BackColor, skipping transparent ones,
        ' and uses that colour for the area outside the rounded corners. If none is found,
        ' ChatComposer.AreaBack is used.
        Dim ctl As Control = b.Parent
        While ctl IsNot Nothing
            If ctl.BackColor.A = 255 Then area = ctl.BackColor : Exit While
            ctl = ctl.Parent
        End While
        ' PaintPillShape fills the full rectangle and draws the face, then returns the text colour
        ' for the current state.
        Dim fore As Color = PaintPillShape(g, New Rectangle(0, 0, b.Width, b.Height),
            area, st.Primary, b.Enabled, st.Hover, st.Down)
        ' 눌림 시 글자 1px 내림
        Dim tr As New Rectangle(0, If(st.Down, 1, 0), b.Width, b.Height - 1)
        ' An image is drawn centred only when the button has no text. When text is present, the
        ' image is not drawn.
        If b.Image IsNot Nothing AndAlso String.IsNullOrEmpty(b.Text) Then
            g.DrawImage(b.Image, (b.Width - b.Image.Width) \ 2, tr.Y + (tr.Height - b.Image.Height) \ 2, b.Image.Width, b.Image.Height)
        Else
            ' NoPrefix shows "&" literally instead of as a mnemonic, and EndEllipsis cuts text
            ' that is too long for the width.
            TextRenderer.DrawText(g, b.Text, b.Font, tr, fore, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ' 알약 하나(그라디언트 둥근 모서리 + 경계선)를 bounds 에 그리고 글자색을 돌려준다.
    '  back — 버튼 바깥 배경색.
    Friend Function PaintPillShape(g As Graphics, bounds As Rectangle, back As Color,
            primary As Boolean, enabled As Boolean, hover As Boolean, down As Boolean) As Color
        ' Shared by PaintPill and PillToolStripRenderer, so buttons and toolstrip items look the
        ' same.
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        ' Filling the whole bounds first makes the corners outside the rounded path match the
        ' surroundings.
        Using bb As New SolidBrush(back)
            g.FillRectangle(bb, bounds)
        End Using
        ' 그림자를 위해 아래 1px 을 남긴다
        Dim face As New Rectangle(bounds.X, bounds.Y, bounds.Width, Math.Max(4, bounds.Height - 1))
        ' The radius is half the face height less one, clamped to 2–15. A 28 px button has face 27
        ' and radius 13, and 32 px gives 15. At 40 px the value would be 19, which is clamped to
        ' 15.
        Dim radius As Integer = Math.Max(2, Math.Min(15, (face.Height - 1) \ 2))
        Dim c1 As Color, c2 As Color, edge As Color, fore As Color
        ' The dark theme changes only neutral pills. Primary pills keep their blue gradient in
        ' both themes.
        If MenuDark AndAlso Not primary Then
            ' 어두운 테마 전용 표면
            If Not enabled Then
                c1 = Color.FromArgb(33, 38, 47) : c2 = c1
                edge = Color.FromArgb(48, 55, 67) : fore = Color.FromArgb(100, 110, 126)
            ElseIf down Then
                c1 = Color.FromArgb(30, 58, 110) : c2 = c1
                edge = Color.FromArgb(96, 165, 250) : fore = Color.White
            ElseIf hover Then
                c1 = Color.FromArgb(49, 58, 74) : c2 = c1
                edge = Color.FromArgb(96, 165, 250) : fore = Color.White
            Else
                c1 = Color.FromArgb(40, 46, 57) : c2 = c1
                edge = Color.FromArgb(63, 72, 87) : fore = Color.FromArgb(226, 232, 240)
            End If
        ElseIf Not enabled Then
            ' Disabled, light theme: the same flat grey for primary and neutral pills.
            c1 = Color.FromArgb(246, 247, 249) : c2 = c1
            edge = Color.FromArgb(229, 231, 235) : fore = Color.FromArgb(160, 168, 180)
        ElseIf primary Then
            ' Primary: the gradient darkens on hover and further when pressed. At rest it ends in
            ' ChatComposer.Accent, and the edge always matches the bottom colour.
            If down Then
                c1 = Color.FromArgb(29, 78, 216) : c2 = Color.FromArgb(30, 64, 175)
            ElseIf hover Then
                c1 = Color.FromArgb(59, 130, 246) : c2 = Color.FromArgb(29, 78, 216)
            Else
                c1 = Color.FromArgb(70, 136, 245) : c2 = ChatComposer.Accent
            End If
            edge = c2 : fore = Color.White
        Else
            ' Neutral, light theme: pressed and hover use light blue tints with blue text, and the
            ' rest state falls to white.
            If down Then
                c1 = Color.FromArgb(224, 234, 252)
                c2 = Color.FromArgb(214, 228, 252)
                edge = Color.FromArgb(96, 140, 236)
                fore = Color.FromArgb(30, 64, 175)
            ElseIf hover Then
                c1 = Color.FromArgb(246, 249, 255)
                c2 = Color.FromArgb(234, 241, 254)
                edge = Color.FromArgb(120, 160, 240)
                fore = Color.FromArgb(29, 78, 216)
            Else
                c1 = Color.White
                c2 = Color.FromArgb(247, 249, 252)
                edge = PillBorder
                fore = PillInk
            End If
        End If
        ' 그림자는 눌림 상태가 아닐 때만 그린다.
        If enabled AndAlso Not down Then
            ' The shadow is the same rounded shape moved 1 px down, drawn beneath the face into
            ' the spare bottom row. Its alpha is 60 for primary pills and 22 for neutral ones.
            Using shadow As Drawing2D.GraphicsPath = ChatComposer.RoundRect(New Rectangle(face.X, face.Y + 1, face.Width, face.Height), radius)
                Using sb As New SolidBrush(Color.FromArgb(If(primary, 60, 22), 15, 23, 42))
                    g.FillPath(sb, shadow)
                End Using
            End Using
        End If
        ' When pressed, the face drops 1 px into the shadow row and no shadow is drawn, so the
        ' button looks pushed in.
        Dim shape As Rectangle = If(down, New Rectangle(face.X, face.Y + 1, face.Width, face.Height), face)
        Using path As Drawing2D.GraphicsPath = ChatComposer.RoundRect(shape, radius)
            ' The gradient rectangle reaches 1 px beyond the path at the top and bottom, so the
            ' path's first and last rows take the end colours.
            Using grad As New Drawing2D.LinearGradientBrush(
                    New Rectangle(shape.X, shape.Y - 1, shape.Width, shape.Height + 2), c1, c2, Drawing2D.LinearGradientMode.Vertical)
                g.FillPath(grad, path)
            End Using
            Using p As New Pen(edge)
                g.DrawPath(p, path)
            End Using
        End Using
        ' Callers use the returned colour to draw the label in the same state.
        Return fore
    End Function

    ' ── 컨테이너 안의 단추를 전부 알약 스타일로: 체크/라디오와 except 에 넘긴 컨트롤은 제외 ──
    Public Sub MakePillsIn(root As Control, Optional except As IEnumerable(Of Control) = Nothing)
        ' A null root is ignored.
        If root Is Nothing Then Return
        Dim skip As New HashSet(Of Control)
        If except IsNot Nothing Then
            For Each c In except
                If c IsNot Nothing Then skip.Add(c)
            Next
        End If
        ' Walks the tree iteratively with a stack. The root itself is styled if it is a button.
        Dim stk As New Stack(Of Control)()
        stk.Push(root)
        While stk.Count > 0
            Dim cur As Control = stk.Pop()
            ' Children are pushed before the current control is tested, so controls inside skipped
            ' buttons are still visited.
            For Each ch As Control In cur.Controls
                stk.Push(ch)
            Next
            Dim bb As ButtonBase = TryCast(cur, ButtonBase)
            If bb Is Nothing OrElse skip.Contains(bb) Then Continue While
            If TypeOf bb Is CheckBox OrElse TypeOf bb Is RadioButton Then Continue While
            ' Buttons are styled as neutral pills without resizing, so existing layouts keep their
            ' sizes. The font is clamped to 9–10 pt, so 8.25 becomes 9 and 12 becomes 10.
            MakePill(bb, False, False, If(bb.Font IsNot Nothing, Math.Max(9, Math.Min(10, bb.Font.SizeInPoints)), 9))
        End While
    End Sub

    ' ToolStrip 을 알약 스타일로 — 항목 그리기는 PillToolStripRenderer 가 처리한다. 높이는 32px 에서 시작.
    Public Sub StylePillToolStrip(ts As ToolStrip)
        ' A null strip is ignored, and any failure during styling is swallowed.
        If ts Is Nothing Then Return
        Try
            ' Each strip gets its own renderer instance.
            ts.Renderer = New PillToolStripRenderer
            ts.GripStyle = ToolStripGripStyle.Hidden
            ts.BackColor = ChatComposer.AreaBack
            ts.Padding = New Padding(8, 3, 8, 3)
            ' The old height is recorded before it is fixed at 32, so the parent can be adjusted
            ' by the difference.
            Dim origH As Integer = ts.Height
            ts.AutoSize = False
            ts.Height = 32
            ' 아래쪽에 붙은 부모 안 위쪽 툴스트립이면, 높이 변화만큼 부모 높이를 보정한다.
            If ts.Dock = DockStyle.Top AndAlso ts.Parent IsNot Nothing AndAlso
               ts.Parent.Dock = DockStyle.Bottom AndAlso ts.Height <> origH Then
                ' For example, a height change from 25 to 32 grows a bottom-docked parent by 7.
                ' The strip then gains room without squeezing its siblings.
                ts.Parent.Height += ts.Height - origH
            End If
            ' Buttons get pill padding, font and colour. Separators are hidden, and the renderer
            ' also draws nothing for them.
            For Each it As ToolStripItem In ts.Items
                If TypeOf it Is ToolStripButton OrElse TypeOf it Is ToolStripDropDownButton OrElse TypeOf it Is ToolStripSplitButton Then
                    it.Margin = New Padding(0, 1, 6, 1)
                    it.Padding = New Padding(10, 2, 10, 2)
                    it.Font = PillFont(9)
                    it.ForeColor = Color.FromArgb(55, 65, 81)
                ElseIf TypeOf it Is ToolStripSeparator Then
                    it.Visible = False
                End If
            Next
            ' 창이 좁으면 항목이 다음 줄로 흐르게 하고, 줄 수만큼 높이를 맞춘다.
            ts.LayoutStyle = ToolStripLayoutStyle.Flow
            ' Every resize recomputes the rows. mFlowBusy stops the height change made there from
            ' recursing.
            AddHandler ts.Resize, Sub(x, y) FitPillToolStripRows(ts)
            ' On disposal, the hidden-item set drops entries that belonged to this strip or that
            ' are ownerless or disposed, and the busy flag is cleared.
            AddHandler ts.Disposed, Sub(x, y)
                                        mAutoHidden.RemoveWhere(Function(item) item.Owner Is Nothing OrElse item.Owner Is ts OrElse item.IsDisposed)
                                        mFlowBusy.Remove(ts)
                                    End Sub
            ' First fit, done after the items have their final padding and font.
            FitPillToolStripRows(ts)
        Catch ex As Exception
        End Try
    End Sub

    ' 흐르는 항목의 줄 수를 세어 높이를 맞춘다. 자리가 없는 라벨은 숨기고, 자리가 나면 다시 보인다.
    Private Sub FitPillToolStripRows(ts As ToolStrip)
        ' Ignores disposed strips and calls made while this strip is already being fitted.
        If ts Is Nothing OrElse ts.IsDisposed OrElse mFlowBusy.Contains(ts) Then Return
        mFlowBusy.Add(ts)
        Try
            ' Available width is the client width minus horizontal padding and 4 px of slack.
            ' Below 40 px, for example before the first layout, nothing is changed.
            Dim avail As Integer = ts.ClientSize.Width - ts.Padding.Horizontal - 4
            If avail < 40 Then Return
            Dim widthNow As Integer = 0
            Dim rows As Integer = 1
            For Each it As ToolStripItem In ts.Items
                ' Separators are hidden and take no width.
                If TypeOf it Is ToolStripSeparator Then Continue For
                ' Plain labels, but not status labels, are the only items this method hides when
                ' space runs out.
                Dim isLabel As Boolean = TypeOf it Is ToolStripLabel AndAlso Not TypeOf it Is ToolStripStatusLabel
                ' Items hidden by other code are skipped. Items hidden here are still measured so
                ' they can reappear when space returns.
                If Not it.Available AndAlso Not mAutoHidden.Contains(it) Then Continue For
                ' Preferred width plus horizontal margin is the space the item takes in the flow.
                Dim w As Integer = it.GetPreferredSize(Size.Empty).Width + it.Margin.Horizontal
                If isLabel Then
                    ' A label that fits on the current row is shown again if it was hidden here. A
                    ' label that does not fit is hidden rather than starting a new row.
                    If widthNow + w <= avail Then
                        If mAutoHidden.Remove(it) Then it.Available = True
                        widthNow += w
                    ElseIf it.Available Then
                        mAutoHidden.Add(it)
                        it.Available = False
                    End If
                Else
                    ' Other items wrap to a new row when they would overflow. The first item on a
                    ' row is always placed, even if it is wider than the space available.
                    If widthNow > 0 AndAlso widthNow + w > avail Then
                        rows += 1 : widthNow = 0
                    End If
                    widthNow += w
                End If
            Next
            ' 26 px per row plus vertical padding. With padding 3/3 that is 32 for one row and 58
            ' for two.
            Dim want As Integer = ts.Padding.Vertical + rows * 26
            If want <> ts.Height Then
                Dim grow As Integer = want - ts.Height
                ts.Height = want
                ' Adjusts the bottom-docked parent by the same amount, as StylePillToolStrip does.
                If ts.Dock = DockStyle.Top AndAlso ts.Parent IsNot Nothing AndAlso
                   ts.Parent.Dock = DockStyle.Bottom Then
                    ts.Parent.Height += grow
                End If
            End If
        Catch ex As Exception
        Finally
            ' Runs on every exit path, including the early return for narrow widths.
            mFlowBusy.Remove(ts)
        End Try
    End Sub

    ' ── 대화창 우클릭 메뉴 ──
    '   WebBrowser 기본 메뉴 대신 그림이면 그림 메뉴, 빈 곳이면 배경색 메뉴를 직접 띄운다.
    Public Sub EnableImageMenu(web As WebBrowser)
        ' A null browser is ignored.
        If web Is Nothing Then Return
        ' 문서가 새로 생겨도 연결되도록 탐색 완료마다 다시 연결한다.
        AddHandler web.DocumentCompleted, Sub() HookImageMenu(web)
        ' Hooks a document that is already loaded without waiting for the next DocumentCompleted.
        HookImageMenu(web)
    End Sub

    '   같은 document 에 이미 연결한 상태(mImgMenuDocs)면 건너뛴다.
    Private Sub HookImageMenu(web As WebBrowser)
        ' The saved background colour is applied to every completed document, even one that is
        ' already hooked.
        ApplyBackColor(web)
        Try
            Dim d As HtmlDocument = web.Document
            If d Is Nothing Then Return
            Dim dom As Object = d.DomDocument
            Dim prev As Object = Nothing
            ' The DOM object is compared by reference. The same document is never hooked twice,
            ' but a replaced document is.
            If mImgMenuDocs.TryGetValue(web, prev) AndAlso prev Is dom Then Return
            ' The Disposed handler is added only the first time a browser is seen. It removes the
            ' browser from the map, so SetBackColor stops touching it.
            If Not mImgMenuDocs.ContainsKey(web) Then AddHandler web.Disposed, Sub() mImgMenuDocs.Remove(web)
            mImgMenuDocs(web) = dom
            ' Hooks the document's own context-menu event.
            AddHandler d.ContextMenuShowing, Sub(s, e) OnChatContextMenu(web, e)
        Catch ex As Exception
        End Try
    End Sub

    ' 그림을 우클릭했으면 "그림 복사", "크게 보기"(원본 파일을 연다), "그림 저장..." 메뉴,
    ' 빈 곳이면 대화창 배경색 메뉴.
    Private Sub OnChatContextMenu(web As WebBrowser, e As HtmlElementEventArgs)
        ' Any exception, such as bad base64, is swallowed. In that case the default menu may or
        ' may not already have been suppressed.
        Try
            ' Looks up the element under the click, in document client coordinates.
            Dim el As HtmlElement = web.Document.GetElementFromPoint(e.ClientMousePosition)
            If el Is Nothing Then Return
            ' For a non-image, the default menu is replaced only on the chat background. Over
            ' text, links or bubbles, the browser's own menu stays.
            If Not String.Equals(el.TagName, "IMG", StringComparison.OrdinalIgnoreCase) Then
                If IsChatBackground(web, el) Then
                    e.ReturnValue = False
                    ShowBackColorMenu(web)
                End If
                Return
            End If
            Dim src As String = el.GetAttribute("src")
            ' Only images that carry their bytes in a data: URI get this menu. Linked web images
            ' and stripped images keep the default menu.
            If String.IsNullOrEmpty(src) OrElse Not src.StartsWith("data:", StringComparison.OrdinalIgnoreCase) Then Return
            Dim comma As Integer = src.IndexOf(","c)
            If comma < 0 Then Return
            ' Decodes everything after the first comma, which is the base64 payload written by
            ' ImageHtml or RestoreImageData.
            Dim imgBytes() As Byte = Convert.FromBase64String(src.Substring(comma + 1))
            Dim href As String = ""
            ' The parent anchor's address decides whether "크게 보기" is offered. It appears only for
            ' chatimg.invalid links, because only those have a saved file.
            If el.Parent IsNot Nothing AndAlso String.Equals(el.Parent.TagName, "A", StringComparison.OrdinalIgnoreCase) Then
                href = el.Parent.GetAttribute("href")
            End If
            ' Setting ReturnValue to False suppresses the browser's own menu.
            e.ReturnValue = False
            Dim m As New ContextMenuStrip With {.ShowImageMargin = False, .Font = PillFont(9.5)}
            Dim mCopy As New ToolStripMenuItem("그림 복사")
            AddHandler mCopy.Click, Sub() CopyImageBytes(imgBytes)
            m.Items.Add(mCopy)
            If href.IndexOf(ChatImageHost, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Dim mBig As New ToolStripMenuItem("크게 보기")
                AddHandler mBig.Click, Sub()
                                          Try
                                              Dim u As New Uri(href)
                                              OpenChatImage(Uri.UnescapeDataString(u.AbsolutePath.TrimStart("/"c)))
                                          Catch ex As Exception
                                          End Try
                                      End Sub
                m.Items.Add(mBig)
            End If
            Dim mSave As New ToolStripMenuItem("그림 저장...")
            AddHandler mSave.Click, Sub() SaveImageBytes(web.FindForm(), imgBytes, src)
            m.Items.Add(mSave)
            ' Disposal is posted with BeginInvoke so it runs after the current close processing,
            ' not while the menu's own events are still running.
            AddHandler m.Closed, Sub() web.BeginInvoke(CType(Sub() m.Dispose(), Action))
            StyleMenu(m)
            m.Show(Cursor.Position)
        Catch ex As Exception
        End Try
    End Sub

    ' 우클릭 위치가 대화창 빈 곳인지 — 글자를 선택 중이거나 링크·그림·입력칸·말풍선·이름 위면 False.
    Private Function IsChatBackground(web As WebBrowser, el As HtmlElement) As Boolean
        Try
            ' A non-empty text selection means the user probably wants the default Copy menu, so
            ' the click is not treated as background. Script failures are ignored.
            Dim sel As Object = web.Document.InvokeScript("eval", New Object() {"String(window.getSelection ? window.getSelection() : '')"})
            If sel IsNot Nothing AndAlso Not String.IsNullOrEmpty(sel.ToString()) Then Return False
        Catch ex As Exception
        End Try
        Dim cur As HtmlElement = el
        While cur IsNot Nothing
            ' Walks up to BODY. Any link, image, input, bubble or name on the way means the click
            ' was not on the background.
            Dim tag As String = If(cur.TagName, "").ToUpperInvariant()
            If tag = "A" OrElse tag = "IMG" OrElse tag = "INPUT" OrElse tag = "TEXTAREA" Then Return False
            ' Padding the class string with spaces makes the test whole-word, so "x bubble"
            ' matches but "bubbles" does not.
            Dim cls As String = " " & cur.GetAttribute("className") & " "
            If cls.Contains(" bubble ") OrElse cls.Contains(" name ") Then Return False
            If tag = "BODY" Then Exit While
            cur = cur.Parent
        End While
        ' Also returns True when the walk runs out of parents before reaching BODY.
        Return True
    End Function

#Region "대화창 배경색"
    ' 레지스트리에 저장된 배경색. 형식이 맞지 않거나 없으면 "" (기본 색).
    Private Function LoadBackColor() As String
        ' Only a "#RRGGBB" value is accepted. A missing key, a wrong type or any other format
        ' means "" (the default colour).
        Try
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\LanvibexCS\ChatInput")
                If k IsNot Nothing Then
                    Dim s As String = TryCast(k.GetValue("ChatBackColor"), String)
                    If s IsNot Nothing AndAlso Regex.IsMatch(s, "^#[0-9A-Fa-f]{6}$") Then Return s
                End If
            End Using
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' An empty string is stored to mean the default colour, and Nothing is stored as "". Registry
    ''' failures are ignored.
    ''' </summary>
    Private Sub SaveBackColor(hex As String)
        Try
            Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\LanvibexCS\ChatInput")
                k.SetValue("ChatBackColor", If(hex, ""))
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Skips disposed browsers and documents that have no body yet.
    ''' </summary>
    Private Sub ApplyBackColor(web As WebBrowser)
        Try
            If web Is Nothing OrElse web.IsDisposed OrElse web.Document Is Nothing Then Return
            Dim b As HtmlElement = web.Document.Body
            If b Is Nothing Then Return
            Dim hex As String = LoadBackColor()
            ' Sets the whole inline style of the body. "" removes it, so the stylesheet's own body
            ' background shows again.
            b.Style = If(String.IsNullOrEmpty(hex), "", "background:" & hex)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Saves first, then repaints every tracked browser from a snapshot of the keys.
    ''' </summary>
    Private Sub SetBackColor(hex As String)
        SaveBackColor(hex)
        For Each w As WebBrowser In New List(Of WebBrowser)(mImgMenuDocs.Keys)
            ApplyBackColor(w)
        Next
    End Sub

    ' 색 칸(사각 스워치).
    Private Function Swatch(hex As String) As Bitmap
        ' A 16×16 bitmap: a 14×14 fill inside a 1 px grey frame. The caller owns it, and
        ' ShowBackColorMenu disposes it when the menu closes.
        Dim bm As New Bitmap(16, 16)
        Using g = Graphics.FromImage(bm), bb = New SolidBrush(ColorTranslator.FromHtml(hex)), pp = New Pen(Color.FromArgb(160, 170, 185))
            g.FillRectangle(bb, 1, 1, 14, 14) : g.DrawRectangle(pp, 1, 1, 13, 13)
        End Using
        Return bm
    End Function

    ' 사용자 정의 색 고르기 — 사용자 정의 색 목록도 레지스트리에 기억한다.
    Private Sub PickCustomBackColor(web As WebBrowser, cur As String)
        ' Any failure, including an invalid hex in cur, ends the method without changing the
        ' colour.
        Try
            Using dlg = New ColorDialog With {.FullOpen = True, .AnyColor = True, .SolidColorOnly = True}
                ' The dialog opens on the current colour, or on the default colour when none is
                ' saved.
                dlg.Color = ColorTranslator.FromHtml(If(String.IsNullOrEmpty(cur), DefaultBack, cur))
                Dim saved() As Integer = Nothing
                Try
                    Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\LanvibexCS\ChatInput")
                        Dim s As String = If(k Is Nothing, Nothing, TryCast(k.GetValue("ChatBackCustom"), String))
                        ' Custom colours are stored as comma-separated Win32 colour integers. A
                        ' non-numeric entry throws, and the stored list is then ignored.
                        If Not String.IsNullOrEmpty(s) Then saved = Array.ConvertAll(s.Split(","c), Function(x) CInt(x))
                    End Using
                Catch ex As Exception
                    saved = Nothing
                End Try
                ' Without a stored list, the ten palette colours fill the dialog's custom slots,
                ' converted with ToWin32 as the dialog expects.
                If saved Is Nothing OrElse saved.Length = 0 Then saved = Array.ConvertAll(BackHexes, Function(h) ColorTranslator.ToWin32(ColorTranslator.FromHtml(h)))
                dlg.CustomColors = saved
                ' On cancel nothing is saved, not even changes to the custom slots.
                If dlg.ShowDialog(web?.FindForm()) <> DialogResult.OK Then Return
                Try
                    Using k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\LanvibexCS\ChatInput")
                        ' The custom slots are saved whenever OK is pressed, even if the chosen
                        ' colour is unchanged.
                        k.SetValue("ChatBackCustom", String.Join(",", dlg.CustomColors))
                    End Using
                Catch ex As Exception
                End Try
                Dim c As Color = dlg.Color
                ' Formats the colour as "#RRGGBB". If it matches a palette entry, for example R
                ' 255, G 238, B 221 giving "#FFEEDD", the next menu checks that palette entry
                ' rather than the custom entry.
                SetBackColor(String.Format("#{0:X2}{1:X2}{2:X2}", c.R, c.G, c.B))
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ShowBackColorMenu(web As WebBrowser)
        ' Read once, so the check marks show the saved colour as it was when the menu opened.
        Dim cur As String = LoadBackColor()
        Dim m As New ContextMenuStrip With {.Font = PillFont(9.5)}
        m.Items.Add(New ToolStripLabel("대화창 배경색") With {.ForeColor = Color.FromArgb(100, 110, 125)})
        For i = 0 To BackNames.Length - 1
            ' hex is local to each pass of the loop, so each item's handler captures its own
            ' colour.
            Dim hex As String = BackHexes(i)
            Dim it As New ToolStripMenuItem(BackNames(i)) With {.Image = Swatch(hex), .Checked = String.Equals(cur, hex, StringComparison.OrdinalIgnoreCase)}
            AddHandler it.Click, Sub() SetBackColor(hex)
            m.Items.Add(it)
        Next
        m.Items.Add(New ToolStripSeparator)
        ' The default entry is checked when no colour is saved.
        Dim itDef As New ToolStripMenuItem("기본 색") With {.Image = Swatch(DefaultBack), .Checked = String.IsNullOrEmpty(cur)}
        AddHandler itDef.Click, Sub() SetBackColor("")
        m.Items.Add(itDef)
        ' ownCur is True when a colour is saved but is not in the palette. The custom entry then
        ' shows that colour and is checked.
        Dim ownCur As Boolean = Not String.IsNullOrEmpty(cur) AndAlso Array.FindIndex(BackHexes, Function(h As String) String.Equals(h, cur, StringComparison.OrdinalIgnoreCase)) < 0
        Dim itOwn As New ToolStripMenuItem("사용자 정의...") With {.Image = Swatch(If(ownCur, cur, "#FFFFFF")), .Checked = ownCur}
        ' Posted with BeginInvoke so the colour dialog opens after the menu has finished closing.
        AddHandler itOwn.Click, Sub() web.BeginInvoke(CType(Sub() PickCustomBackColor(web, cur), Action))
        m.Items.Add(itOwn)
        ' 메뉴가 닫히면 스워치 비트맵과 메뉴를 정리한다.
        AddHandler m.Closed, Sub() web.BeginInvoke(CType(Sub()
                                                              For Each it As ToolStripItem In m.Items
                                                                  If it.Image IsNot Nothing Then it.Image.Dispose()
                                                              Next
                                                              m.Dispose()
                                                          End Sub, Action))
        StyleMenu(m)
        m.Show(Cursor.Position)
    End Sub
#End Region

    ''' <summary>
    ''' Errors, such as undecodable bytes or a busy clipboard, are shown to the user in a message
    ''' box.
    ''' </summary>
    Private Sub CopyImageBytes(bytes() As Byte)
        Try
            ' new Bitmap(img) makes a copy that no longer depends on the source stream.
            Using ms As New IO.MemoryStream(bytes), img As Image = Image.FromStream(ms), bmp As New Bitmap(img)
                Dim d As New DataObject()
                ' Puts the image on the clipboard in two forms: a bitmap for general use and a
                ' "PNG" stream for programs that read that format.
                d.SetData(DataFormats.Bitmap, True, bmp)
                Dim pngMs As New IO.MemoryStream() : bmp.Save(pngMs, Imaging.ImageFormat.Png) : pngMs.Position = 0
                d.SetData("PNG", False, pngMs)
                ' Passing True keeps the data on the clipboard after the program exits.
                Clipboard.SetDataObject(d, True)
            End Using
        Catch ex As Exception
            MsgBox("그림을 복사하지 못했습니다." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the raw decoded bytes as they are. The suggested extension is taken from the data:
    ''' URI's MIME type.
    ''' </summary>
    Private Sub SaveImageBytes(owner As Form, bytes() As Byte, src As String)
        Try
            ' The same mapping as ImageHtml in reverse. Any other MIME type is saved as .jpg.
            Dim ext As String = If(src.StartsWith("data:image/png", StringComparison.OrdinalIgnoreCase), ".png",
                                If(src.StartsWith("data:image/gif", StringComparison.OrdinalIgnoreCase), ".gif",
                                If(src.StartsWith("data:image/bmp", StringComparison.OrdinalIgnoreCase), ".bmp", ".jpg")))
            Using dlg As New SaveFileDialog()
                ' The suggested name is 그림_ followed by a date_time stamp and the extension.
                dlg.FileName = "그림_" & Date.Now.ToString("yyyyMMdd_HHmmss") & ext
                dlg.Filter = "그림 파일 (*" & ext & ")|*" & ext & "|모든 파일 (*.*)|*.*"
                If dlg.ShowDialog(owner) = DialogResult.OK Then IO.File.WriteAllBytes(dlg.FileName, bytes)
            End Using
        Catch ex As Exception
            MsgBox("그림을 저장하지 못했습니다." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

#Region "둥근 메뉴"
    ' ── 우클릭 메뉴를 알약 스타일로: ModernMenuRenderer + Win11 둥근 창 모서리 ──
    Public Sub StyleMenu(menu As ToolStripDropDown)
        ' Ignores null and disposed menus.
        If menu Is Nothing OrElse menu.IsDisposed Then Return
        Try
            ' One renderer serves all menus. Its colours are read from MenuDark at draw time.
            If mMenuRenderer Is Nothing Then mMenuRenderer = New ModernMenuRenderer
            menu.Renderer = mMenuRenderer
            menu.Font = PillFont(9.5)
            ' BackColor is fixed when the menu is styled, so a menu styled before a theme change
            ' keeps its old background until styled again.
            menu.BackColor = If(MenuDark, Color.FromArgb(30, 34, 42), Color.White)
            menu.Padding = New Padding(4, 6, 4, 6)
            For Each it As ToolStripItem In menu.Items
                If TypeOf it Is ToolStripMenuItem Then
                    ' Menu items get extra right padding. Title labels are smaller and get less
                    ' padding.
                    it.Padding = New Padding(4, 5, 12, 5)
                ElseIf TypeOf it Is ToolStripLabel Then
                    it.Padding = New Padding(4, 2, 4, 4)
                    it.Font = PillFont(8.5)
                End If
            Next
            Dim prev As Object = Nothing
            ' The weak table acts as a set, so the HandleCreated hook is attached once per menu. A
            ' recreated window handle gets its corners rounded again.
            If Not mStyledMenus.TryGetValue(menu, prev) Then
                mStyledMenus.Add(menu, Nothing)   ' 메뉴마다 한 번만 연결
                AddHandler menu.HandleCreated, Sub() RoundMenuCorners(menu)
            End If
            ' The handle already exists, so its corners are rounded now instead of waiting for the
            ' next HandleCreated.
            If menu.IsHandleCreated Then RoundMenuCorners(menu)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Weak keys let disposed menus drop out without explicit removal.
    ''' </summary>
    Private ReadOnly mStyledMenus As New Runtime.CompilerServices.ConditionalWeakTable(Of ToolStripDropDown, Object)

    ' DWMWA_WINDOW_CORNER_PREFERENCE(33) = DWMWCP_ROUNDSMALL(3). Win11 이전엔 무시된다.
    Private Sub RoundMenuCorners(menu As ToolStripDropDown)
        Try
            Dim pref As Integer = 3
            ' Both the result code and any exception are ignored, so failure only leaves square
            ' corners.
            DwmSetWindowAttribute(menu.Handle, 33, pref, 4)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Toolstrip renderer that draws every button as a neutral pill through PaintPillShape, with
    ''' text colours matching its fore colours.
    ''' </summary>
    Private NotInheritable Class PillToolStripRenderer
        Inherits ToolStripSystemRenderer

        Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
            ' A flat fill in the strip's own BackColor.
            Using bb As New SolidBrush(e.ToolStrip.BackColor)
                e.Graphics.FillRectangle(bb, e.AffectedBounds)
            End Using
        End Sub

        ''' <summary>
        ''' Left empty, so the strip has no border line.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
        End Sub

        Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
            Dim it As ToolStripItem = e.Item
            ' The owner's colour fills outside the rounded corners.
            Dim back As Color = If(it.Owner IsNot Nothing, it.Owner.BackColor, ChatComposer.AreaBack)
            ' Hover counts only while the item is not pressed. Toolstrip items are never drawn as
            ' primary pills.
            PaintPillShape(e.Graphics, New Rectangle(0, 0, it.Width, it.Height), back, False, it.Enabled, it.Selected AndAlso Not it.Pressed, it.Pressed)
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            ' Text colours for buttons follow PaintPillShape's neutral fore colours. When pressed,
            ' the text also drops 1 px with the face.
            If TypeOf e.Item Is ToolStripButton OrElse TypeOf e.Item Is ToolStripDropDownButton OrElse TypeOf e.Item Is ToolStripSplitButton Then
                If MenuDark Then
                    e.TextColor = If(Not e.Item.Enabled, Color.FromArgb(100, 110, 126), If(e.Item.Selected OrElse e.Item.Pressed, Color.White, Color.FromArgb(226, 232, 240)))
                    If e.Item.Pressed Then
                        e.TextRectangle = New Rectangle(e.TextRectangle.X, e.TextRectangle.Y + 1, e.TextRectangle.Width, e.TextRectangle.Height)
                    End If
                ElseIf Not e.Item.Enabled Then
                    e.TextColor = Color.FromArgb(160, 168, 180)
                ElseIf e.Item.Pressed Then
                    e.TextColor = Color.FromArgb(30, 64, 175)
                    e.TextRectangle = New Rectangle(e.TextRectangle.X, e.TextRectangle.Y + 1, e.TextRectangle.Width, e.TextRectangle.Height)
                ElseIf e.Item.Selected Then
                    e.TextColor = Color.FromArgb(29, 78, 216)
                Else
                    e.TextColor = PillInk
                End If
            End If
            ' Other item types keep the colour of the base renderer.
            MyBase.OnRenderItemText(e)
        End Sub

        Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
            ' Arrow colour follows the theme and whether the item is selected.
            If MenuDark Then
                e.ArrowColor = If(e.Item IsNot Nothing AndAlso e.Item.Selected, Color.White, Color.FromArgb(148, 163, 184))
            Else
                e.ArrowColor = If(e.Item IsNot Nothing AndAlso e.Item.Selected, Color.FromArgb(29, 78, 216), Color.FromArgb(100, 116, 139))
            End If
            MyBase.OnRenderArrow(e)
        End Sub

        ''' <summary>
        ''' Drop-down buttons use the same pill background as plain buttons.
        ''' </summary>
        Protected Overrides Sub OnRenderDropDownButtonBackground(e As ToolStripItemRenderEventArgs)
            OnRenderButtonBackground(e)
        End Sub

        ''' <summary>
        ''' Separators are not drawn, and StylePillToolStrip hides them.
        ''' </summary>
        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        End Sub
    End Class

    ''' <summary>
    ''' Menu renderer whose colour properties check MenuDark on every call, so one shared instance
    ''' follows theme changes.
    ''' </summary>
    Private NotInheritable Class ModernMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Private Shared ReadOnly Property Ink As Color
            Get
                If Not MenuDark Then Return Color.FromArgb(51, 65, 85)
                Return Color.FromArgb(226, 232, 240)
            End Get
        End Property

        Private Shared ReadOnly Property InkHot As Color
            Get
                If Not MenuDark Then Return Color.FromArgb(29, 78, 216)
                Return Color.FromArgb(147, 197, 253)
            End Get
        End Property

        Private Shared ReadOnly Property HotBack As Color
            Get
                If Not MenuDark Then Return Color.FromArgb(236, 242, 254)
                Return Color.FromArgb(30, 41, 66)
            End Get
        End Property

        Private Shared ReadOnly Property Edge As Color
            Get
                If Not MenuDark Then Return Color.FromArgb(214, 221, 231)
                Return Color.FromArgb(55, 63, 77)
            End Get
        End Property

        Public Sub New()
            ' Turns off the base renderer's own rounded edge. Window corners come from
            ' RoundMenuCorners instead.
            RoundedEdges = False
        End Sub

        Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
            ' Clears the whole surface to the theme background.
            e.Graphics.Clear(If(MenuDark, Color.FromArgb(30, 34, 42), Color.White))
        End Sub

        Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
            Using p As New Pen(Edge)
                ' A 1 px frame in the theme edge colour.
                e.Graphics.DrawRectangle(p, 0, 0, e.ToolStrip.Width - 1, e.ToolStrip.Height - 1)
            End Using
        End Sub

        ''' <summary>
        ''' Left empty, so no grey image column is painted.
        ''' </summary>
        Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
        End Sub

        Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
            Dim it As ToolStripItem = e.Item
            ' Only selected, enabled items get a highlight: a rounded rectangle inset 4 px at the
            ' sides and 1 px at the top and bottom, with radius 6.
            If it.Selected AndAlso it.Enabled Then
                Dim g As Graphics = e.Graphics
                g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Using path As Drawing2D.GraphicsPath = ChatComposer.RoundRect(New Rectangle(4, 1, it.Width - 8, it.Height - 2), 6)
                    Using bb As New SolidBrush(HotBack)
                        g.FillPath(bb, path)
                    End Using
                End Using
            End If
        End Sub

        Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
            Dim it As ToolStripItem = e.Item
            ' Text colour order: title labels are grey, disabled items dim, selected items hot. An
            ' item whose ForeColor differs from its owner's keeps that colour, with Accent mapped
            ' to InkHot in the dark theme. Everything else uses Ink.
            If TypeOf it Is ToolStripLabel Then
                e.TextColor = Color.FromArgb(120, 130, 145)
            ElseIf Not it.Enabled Then
                e.TextColor = Color.FromArgb(165, 172, 184)
            ElseIf it.Selected Then
                e.TextColor = InkHot
            ElseIf it.Owner IsNot Nothing AndAlso it.ForeColor <> it.Owner.ForeColor Then
                e.TextColor = If(MenuDark AndAlso it.ForeColor = ChatComposer.Accent, InkHot, it.ForeColor)
            Else
                e.TextColor = Ink
            End If
            MyBase.OnRenderItemText(e)
        End Sub

        Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
            ' A 1 px line at half the item height, inset 10 px on each side.
            Dim y As Integer = e.Item.Height \ 2
            Using p As New Pen(If(MenuDark, Color.FromArgb(55, 63, 77), Color.FromArgb(229, 233, 239)))
                e.Graphics.DrawLine(p, 10, y, e.Item.Width - 10, y)
            End Using
        End Sub

        Protected Overrides Sub OnRenderItemCheck(e As ToolStripItemImageRenderEventArgs)
            Dim g As Graphics = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            Dim r As Rectangle = e.ImageRectangle
            ' For a checked item with an image, such as a colour swatch, the image gets a 2 px
            ' Accent frame inflated 2 px around it instead of a tick.
            If e.Image IsNot Nothing Then
                g.DrawImage(e.Image, r)
                r.Inflate(2, 2)
                Using path As Drawing2D.GraphicsPath = ChatComposer.RoundRect(r, 4)
                    Using p As New Pen(ChatComposer.Accent, 2.0F)
                        g.DrawPath(p, path)
                    End Using
                End Using
                Return
            End If
            ' Without an image, the check is a centred Accent dot, at most 8 px across.
            Dim dot As Integer = Math.Min(8, Math.Min(r.Width, r.Height))
            Using bb As New SolidBrush(ChatComposer.Accent)
                g.FillEllipse(bb, r.X + (r.Width - dot) / 2.0F, r.Y + (r.Height - dot) / 2.0F, dot, dot)
            End Using
        End Sub

        Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
            ' Selected items get the hot arrow colour.
            e.ArrowColor = If(e.Item IsNot Nothing AndAlso e.Item.Selected, InkHot, Color.FromArgb(100, 116, 139))
            MyBase.OnRenderArrow(e)
        End Sub
    End Class
#End Region

#Region "입력칸"
    ' 입력칸 내용을 실행 취소가 가능하게 지운다.
    Public Sub ClearInputUndoable(input As RichTextBox)
        If input Is Nothing OrElse input.IsDisposed Then Return
        Try
            ' Deleting through the selection makes the removal an ordinary edit, which the box's
            ' Undo can reverse. An empty box is only focused.
            If input.TextLength > 0 Then
                input.SelectAll()
                input.SelectedText = ""
            End If
            input.Select()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' One painter per input box. The weak keys let it go when the box is collected.
    ''' </summary>
    Private ReadOnly mPainters As New Runtime.CompilerServices.ConditionalWeakTable(Of RichTextBox, InputPainter)

    ' 입력칸 스타일: 맑은 고딕 11pt, 흰 바탕, 안쪽 여백과 안내문구(hint).
    Public Sub StyleChatInput(input As RichTextBox, Optional hint As String = DefaultInputHint)
        ' A null box is ignored, and failures are swallowed.
        If input Is Nothing Then Return
        Try
            If mChatInputFont Is Nothing Then
                Dim ft As New Font("맑은 고딕", 11.0F)
                ' Font substitutes another family without error when the requested one is missing.
                ' Checking Name catches this, and the message box font's family at 11 pt is used
                ' instead.
                If ft.Name <> "맑은 고딕" AndAlso ft.Name <> "Malgun Gothic" Then
                    ft.Dispose()
                    ft = New Font(SystemFonts.MessageBoxFont.FontFamily, 11.0F)
                End If
                mChatInputFont = ft
            End If
            ' All styled input boxes share this one font, which is never disposed.
            input.Font = mChatInputFont
            input.ForeColor = Color.FromArgb(31, 41, 55)
            input.BackColor = Color.White
            ' Turning URL detection off keeps the box from turning typed addresses into its own
            ' links.
            input.DetectUrls = False
            ' Only a context menu already assigned to the box is styled.
            If input.ContextMenuStrip IsNot Nothing Then StyleMenu(input.ContextMenuStrip)
            Dim ip As InputPainter = Nothing
            ' Styling again only changes the hint. A second painter would subclass the same window
            ' twice.
            If mPainters.TryGetValue(input, ip) Then
                ip.Hint = hint
            Else
                mPainters.Add(input, New InputPainter(input, hint))
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Subclasses the box's window so it can draw the hint after normal painting and set the inner
    ''' text rectangle for padding.
    ''' </summary>
    Private Class InputPainter
        Inherits NativeWindow
        Private Const WM_PAINT As Integer = &HF
        Private ReadOnly mBox As RichTextBox
        Public Property Hint As String

        Public Sub New(box As RichTextBox, hintText As String)
            mBox = box
            Hint = hintText
            ' Follows handle recreation: attaches to each new handle and releases the old one when
            ' it is destroyed.
            AddHandler box.HandleCreated, Sub() Attach()
            AddHandler box.HandleDestroyed, Sub() ReleaseHandle()
            AddHandler box.Resize, Sub() ApplyPadding()
            ' Text and focus changes repaint, so the hint appears or disappears at once.
            AddHandler box.TextChanged, Sub() box.Invalidate()
            AddHandler box.GotFocus, Sub() box.Invalidate()
            AddHandler box.LostFocus, Sub() box.Invalidate()
            ' Attaches now if the box already has a window.
            If box.IsHandleCreated Then Attach()
        End Sub

        Private Sub Attach()
            Try
                ' A NativeWindow holds one handle, so any earlier one is released before the new
                ' one is assigned.
                If Handle <> IntPtr.Zero Then ReleaseHandle()
                AssignHandle(mBox.Handle)
                ApplyPadding()
            Catch ex As Exception
            End Try
        End Sub

        Private Function Inner() As Rectangle
            Dim r As Rectangle = mBox.ClientRectangle
            ' 10 px left and right, 6 px top and 2 px bottom, with a minimum size of 10×10. A
            ' 300×60 client gives (10, 6, 280, 52).
            Return New Rectangle(10, 6, Math.Max(10, r.Width - 20), Math.Max(10, r.Height - 8))
        End Function

        ' 여러 줄 입력칸의 글자 영역을 안쪽으로 줄여 여백을 둔다(EM_SETRECT).
        Private Sub ApplyPadding()
            Try
                ' EM_SETRECT applies only to multiline edit controls, so single-line boxes get no
                ' padding.
                If Not mBox.IsHandleCreated OrElse Not mBox.Multiline Then Return
                Dim rcInner As Rectangle = Inner()
                Dim rc As New RECT With {.Left = rcInner.Left, .Top = rcInner.Top, .Right = rcInner.Right, .Bottom = rcInner.Bottom}
                ' The RECT is passed by reference, so lParam points to it.
                SendRect(mBox.Handle, EM_SETRECT, IntPtr.Zero, rc)
            Catch ex As Exception
            End Try
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            ' The base paint runs first. The hint is then drawn on top, only while the box holds
            ' no text.
            MyBase.WndProc(m)
            If m.Msg = WM_PAINT AndAlso mBox.TextLength = 0 AndAlso Not String.IsNullOrEmpty(Hint) Then
                Try
                    ' Draws straight onto the box's window, over what the control has just
                    ' painted.
                    Using g As Graphics = Graphics.FromHwnd(mBox.Handle)
                        TextRenderer.DrawText(g, Hint, mBox.Font, Inner(), Color.FromArgb(150, 158, 170),
                                              TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
                    End Using
                Catch ex As Exception
                End Try
            End If
        End Sub

        Private Const EM_SETRECT As Integer = &HB3

        <StructLayout(LayoutKind.Sequential)> Private Structure RECT
            Public Left, Top, Right, Bottom As Integer
        End Structure

        <DllImport("user32.dll", EntryPoint:="SendMessageW")>
        Private Shared Function SendRect(hWnd As IntPtr, msg As Integer, wParam As IntPtr, ByRef r As RECT) As IntPtr
        End Function
    End Class

    ' 맑은 고딕 10pt 가 있으면 그 폰트, 없으면 Nothing.
    Public Function InputFont() As Font
        ' When the font is missing, the result stays Nothing, and each later call tries again.
        If mInputFont Is Nothing Then
            Try
                Dim ft As New Font("맑은 고딕", 10.0F)
                ' An exact name check, because Font would otherwise return a substitute family
                ' without complaint.
                If ft.Name = "맑은 고딕" OrElse ft.Name = "Malgun Gothic" Then mInputFont = ft Else ft.Dispose()
            Catch ex As Exception
            End Try
        End If
        Return mInputFont
    End Function
#End Region

    ' 그림말풍선 클릭 — 파일의 이름으로 이 PC에 남아 있는 원본을 연다.
    Private Sub OpenChatImage(name As String)
        Try
            ' Only the file name is kept, so the lookup never leaves the chat image folder.
            name = IO.Path.GetFileName(name)
            If String.IsNullOrEmpty(name) Then Return
            Dim path As String = IO.Path.Combine(FileTransfer.GetChatImageFolder(), name)
            If IO.File.Exists(path) Then
                ' Opens the saved original through Process.Start. A file that exists only on the
                ' other PC gets the explanation message instead.
                Process.Start(path)
            Else
                MsgBox("이 PC에는 그림 파일이 남아 있지 않습니다." & vbCrLf & "(그림은 주고받은 PC의 받은파일\대화그림 폴더에만 저장됩니다)", MsgBoxStyle.Information)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub OpenExternal(url As String)
        ' Null or empty addresses do nothing.
        If String.IsNullOrEmpty(url) Then Return
        Dim u As String = url.ToLowerInvariant()
        ' The scheme check ignores case. Addresses with any other scheme are dropped without a
        ' message, and launch errors are swallowed.
        If u.StartsWith("http://") OrElse u.StartsWith("https://") OrElse u.StartsWith("mailto:") Then
            Try : Process.Start(url) : Catch ex As Exception : End Try
        End If
    End Sub
End Module
