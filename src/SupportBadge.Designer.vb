Partial Class SupportBadge
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            mPulse.Stop()
            mPulse.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
