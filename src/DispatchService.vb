''' <summary>
''' Runs an action on the WPF application's dispatcher thread, inline when already on it or when no
''' application exists; Invoke waits for completion, while InvokeAsync queues the action and
''' returns.
''' </summary>
Friend Module DispatchService
    Public Sub Invoke(ByVal action As Action)
        Dim dispatchObject = Windows.Application.Current?.Dispatcher
        If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess() Then
            action.Invoke()
        Else
            dispatchObject.Invoke(action)
        End If
    End Sub

    Public Sub InvokeAsync(ByVal action As Action)
        Dim dispatchObject = Windows.Application.Current?.Dispatcher
        If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess() Then
            action.Invoke()
        Else
            dispatchObject.InvokeAsync(action)
        End If
    End Sub
End Module
