' Tracks this client's co-watch context: whether the server supports the protocol, whether this
' window is a view or control guest and of which host, whether it was promoted to the main
' connection, and which other agents are watching. Handle parses one live message, updates those
' fields and returns a Korean notice (or ""), setting guestChanged whenever guest fields change so
' the form recomputes input forwarding. TryChat unpacks chat payloads. PickPull and Pick open the
' picker with a caller-supplied agent loader and turn the choice into an agent or an add/remove
' message. Reset runs when the main connection drops.
Imports System.Collections.Generic
Imports System.Windows.Forms

''' <summary>
''' 원격제어 클라이언트(=도움 요청자)의 상담원 함께보기(공동관찰) 상태 + 프로토콜 처리.
''' handler 는 '받아 적기 → 화면 문구 돌려주기'만 하고, 상담원 선택 창(Pick/PickPull)은 목록을 불러오는 함수를
''' 호출부에서 받아 쓴다.
''' </summary>
Public Class CoWatchViewerState
    ' 서버가 공동관찰 프로토콜을 지원하는지.
    Public PeerSupports As Boolean
    ' 공동관찰 게스트 상태(""=비게스트). mode=control 이면 마우스/키보드 전달 활성.
    Public GuestMode As String = ""   ' "" | view | control
    Public GuestHost As String = ""   ' 주 연결/제어권을 가진 상담원
    ' 형제→주 연결 승격(promote) 완료 후 true — 이 창이 주 연결(제어/원격제어 재개 경로)이다.
    Public Promoted As Boolean
    ' 승격 풀이 진행 중이면 그 상담원 이름. 비면 평상시.
    Public PullFrom As String = ""
    ' 마지막으로 받은 상대 공동관찰 상태(이름·상태 문구) — 나중에 상태창을 열 때 복원용.
    Public LastStateName As String = ""
    Public LastStateStatus As String = ""
    ' 함께 보고 있는 다른 상담원.
    Public ReadOnly Watchers As New Dictionary(Of String, String)(StringComparer.Ordinal)   ' 이름→status

    Public ReadOnly Property IsGuest As Boolean
        Get
            Return GuestMode <> ""
        End Get
    End Property

    ''' <summary>주 연결이 내려갔을 때 호출 — 공동관찰 문맥과 피어 지원 여부(PeerSupports)를 비운다.</summary>
    Public Sub Reset()
        ' PullFrom and the LastState fields are not cleared here.
        PeerSupports = False
        GuestMode = ""
        GuestHost = ""
        Promoted = False
        Watchers.Clear()
    End Sub

    ''' <summary>라이브 수신(coWatch &lt;본문&gt;) 1건을 처리해 화면에 띄울 문구를 돌려준다("" = 표시 없음).
    ''' guestChanged = GuestMode/GuestHost 가 바뀌어 폼의 MouseControl/KeyControl(원격제어 전달 여부)을 다시 계산해야
    ''' 하면 true.</summary>
    Public Function Handle(ByVal message As String, ByRef guestChanged As Boolean) As String
        guestChanged = False
        Dim p = CoWatchProto.Parse(message)
        If p Is Nothing OrElse p.Length = 0 Then Return ""
        ' Missing tokens read as "" so short messages never index past the array; for example
        ' ["guest"] yields mode view and an empty host.
        Dim tok As Func(Of Integer, String) = Function(i) If(i < p.Length, p(i), "")
        Select Case p(0)
            Case "guest"   ' ["guest", mode, host]
                ' Anything other than exactly "control", including a missing token, becomes
                ' "view".
                GuestMode = If(tok(1) = "control", "control", "view")
                GuestHost = tok(2)
                guestChanged = True
                ' 승격 풀 대상(PullFrom)이 새 게스트 호스트면 게스트 전환은 풀 과정의 일부 — 안내 문구 억제.
                If PullFrom <> "" AndAlso GuestHost = PullFrom Then Return ""
                Return GuestHost & " 상담원과 함께보기 중입니다. (" & CoWatchProto.ModeText(GuestMode) &
                    If(GuestMode = "control", ": 마우스·키보드 조작 가능)", ": 화면만 볼 수 있습니다)")
            Case "promote"   ' 이 창이 주 연결이 되었다 — 연결/제어 재개 경로 변경
                ' The host and pull flag are captured before clearing, because the notice names
                ' the old host and its wording depends on whether a pull was running.
                Dim hostWas = GuestHost, pullWas = (PullFrom <> "")
                PullFrom = "" : GuestMode = "" : GuestHost = ""
                PeerSupports = True   ' 승격을 보낸 서버는 공동관찰을 지원한다
                Promoted = True
                guestChanged = True
                ' A pull in progress gives the "took control from" wording; otherwise the host is
                ' taken to have left.
                If pullWas Then Return (If(hostWas <> "", hostWas & " 상담원에게서 ", "")) & _
                    "제어권을 가져왔습니다. 이제 이 창에서 지원을 이어갑니다."
                Return (If(hostWas <> "", hostWas & " 상담원이 나가서 ", "")) &
                    "이 창이 주 연결을 이어받았습니다. (마우스·키보드 조작 가능, 다른 상담원과 함께보기 가능)"
            Case "state"    ' ["state", 이름, 상태, 모드/사유]
                Dim nm = tok(1)
                ' Recorded for every status, including ones not handled below, before the switch.
                LastStateName = nm : LastStateStatus = tok(2)
                Select Case tok(2)
                    ' A repeat join overwrites the existing entry; names are matched ordinally, so
                    ' case matters.
                    Case "joined" : Watchers(nm) = tok(3) : Return nm & " 상담원이 함께 보고 있습니다. (" & CoWatchProto.ModeText(tok(3)) & ")"
                    Case "failed" : Watchers.Remove(nm) : Return nm & " 상담원 함께보기 연결에 실패했습니다." & If(tok(3) <> "", " (" & tok(3) & ")", "")
                    Case "left" : Watchers.Remove(nm) : Return nm & " 상담원의 함께보기가 끝났습니다."
                    ' Connecting only produces a notice and leaves Watchers unchanged.
                    Case "connecting" : Return nm & " 상담원에게 함께보기 연결 중입니다... (" & CoWatchProto.ModeText(tok(3)) & ")"
                End Select
        End Select
        ' Unknown commands or statuses give no notice, and guestChanged stays false unless set
        ' above.
        Return ""
    End Function

    ''' <summary>채팅(coChat &lt;보낸사람&gt; &lt;b64 본문&gt;) 페이로드를 풀어 (보낸사람, 본문)을 돌려준다 — 창 라우팅은
    ''' 원격제어 폼이 맡는다.</summary>
    Public Shared Function TryChat(ByVal message As String, ByRef name As String, ByRef text As String) As Boolean
        Dim p = CoWatchProto.Parse(message)
        ' Needs at least three tokens with "chat" first; on failure name and text are left
        ' untouched.
        If p Is Nothing OrElse p.Length < 3 OrElse p(0) <> "chat" Then Return False
        name = p(1) : text = CoWatchProto.DecodeText(p(2))
        Return True
    End Function

    ' ── 선택 창(모달) ───────────────────────────────────────────────
    ''' <summary>승격(pull) 전용 간이 선택 — 열린 상담원 목록에서 단일 선택해 고른 <see cref="CoWatchAgent"/>(없으면
    ''' Nothing). validate: 선택 창에 넘기는 전제 조건 검사.</summary>
    Public Shared Function PickPull(ByVal owner As IWin32Window, ByVal loadAgents As Func(Of List(Of CoWatchAgent)),
                                    Optional ByVal validate As Func(Of String) = Nothing) As CoWatchAgent
        Using dlg As New CoWatchPicker(loadAgents, True) With {.CheckBeforeChoose = validate}
            ' Cancel or any result other than OK yields Nothing.
            If dlg.ShowDialog(owner) <> DialogResult.OK Then Return Nothing
            Return dlg.ChosenAgent
        End Using
    End Function

    ''' <summary>함께보기 전용 선택 — 상담원 선택과 권한(view/control), 그리고 이미 함께 보는 상담원
    ''' 목록과 제외. 결과 메시지: add(종류·모드·이름·연결정보) 또는 remove, 취소면 Nothing.</summary>
    Public Function Pick(ByVal owner As IWin32Window, ByVal loadAgents As Func(Of List(Of CoWatchAgent)),
                         Optional ByVal validate As Func(Of String) = Nothing) As String
        ' The live Watchers dictionary is handed to the picker, and false selects the co-watch
        ' mode rather than the pull mode used above.
        Using dlg As New CoWatchPicker(loadAgents, Watchers, False) With {.CheckBeforeChoose = validate}
            If dlg.ShowDialog(owner) <> DialogResult.OK OrElse dlg.ChosenAgent Is Nothing Then Return Nothing
            Dim a = dlg.ChosenAgent
            ' Only "remove" is special; any other action is sent as the add mode, with the port
            ' converted to text.
            If dlg.ChosenAction = "remove" Then Return CoWatchProto.Build("remove", a.Name)
            Return CoWatchProto.Build("add", a.Kind, dlg.ChosenAction, a.Name, a.Ip, a.Port.ToString(), a.LocalIp)
        End Using
    End Function
End Class
