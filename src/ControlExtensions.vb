' Runs an action on the thread that owns a control, and only while that control has a live handle.
Public Module ControlExtensions
    Public Sub InvokeOnUiThreadIfRequired(control As Control, action As Action)
        'Invokes an action on the thread which created the control
        If Not control.Disposing AndAlso Not control.IsDisposed AndAlso control.IsHandleCreated Then
            If control.InvokeRequired Then
                ' Queues the action asynchronously, so the caller does not wait for it to run.
                control.BeginInvoke(action)
            Else
                action()
            End If
        End If
    End Sub
End Module
