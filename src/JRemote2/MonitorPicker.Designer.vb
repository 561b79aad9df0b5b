Imports JRemote
Namespace JRemote2
Partial Class MonitorPicker
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            mViewer = Nothing
            mTip.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
