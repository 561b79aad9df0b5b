Partial Class ReconnectOverlay
    Inherits Form

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then mTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
