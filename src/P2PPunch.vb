' Holds one pending punch: its tag, the first endpoint reported through Got, and an event that
' waiters block on until any report arrives.
Imports System.Net
Imports System.Threading

''' <summary>펀치 대기 중인 tag 1건. 경로별 도착 EndPoint를 전달받아 첫 신호가 winner.</summary>
Friend NotInheritable Class P2PPunch
    Public ReadOnly Tag As ULong
    Public ReadOnly Done As New ManualResetEventSlim(False)
    Private mWinner As IPEndPoint

    Public Sub New(ByVal t As ULong)
        Tag = t
    End Sub

    Public ReadOnly Property Winner As IPEndPoint
        Get
            SyncLock Me
                Return mWinner
            End SyncLock
        End Get
    End Property

    ''' <summary>신호 도착. 첫 호출이 winner. 이후 호출의 EndPoint는 무시.</summary>
    Public Sub Got(ByVal ep As IPEndPoint)
        SyncLock Me
            ' A Nothing argument leaves the slot open for a later call, yet Done is still set.
            If mWinner Is Nothing Then mWinner = ep
        End SyncLock
        Done.Set()
    End Sub
End Class
