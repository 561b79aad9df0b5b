Partial Class RebootRequestDialog
    Inherits Form

    Private ReadOnly btnRestart As New Button()
    Private ReadOnly btnCancel As New Button()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then mTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
