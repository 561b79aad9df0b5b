Namespace JRemote2
Partial Class JRemoteViewer2
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            Disconnect()
            If mFilterAdded Then Application.RemoveMessageFilter(Me)
            mFilterAdded = False
            SyncLock mLock
                If mBackG IsNot Nothing Then mBackG.Dispose()
                If mBack IsNot Nothing Then mBack.Dispose()
                mBackG = Nothing
                mBack = Nothing
            End SyncLock
        Catch ex As Exception
        End Try
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
