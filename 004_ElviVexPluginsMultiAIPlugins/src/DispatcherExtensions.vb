' Extension methods let any thread run an action on a WPF Dispatcher's thread. The
' InvokeIfRequired variants block until the action has run, and call it directly when the caller
' is already on that thread. InvokeAsynchronouslyInBackground queues the action at Background
' priority without waiting for it.
Imports System.Runtime.CompilerServices
Imports System.Windows.Threading

Module DispatcherExtensions

    <Extension()>
    Public Sub InvokeIfRequired(dispatcher As Dispatcher, action As Action, priority As DispatcherPriority)
        If Not dispatcher.CheckAccess() Then
            dispatcher.Invoke(priority, action)
        Else
            action()
        End If
    End Sub
    <Extension()>
    Public Sub InvokeIfRequired(dispatcher As Dispatcher, action As Action)
        If Not dispatcher.CheckAccess() Then
            dispatcher.Invoke(DispatcherPriority.Normal, action)
        Else
            action()
        End If
    End Sub

    <Extension()>
    Public Sub InvokeInBackgroundIfRequired(dispatcher As Dispatcher, action As Action)
        If Not dispatcher.CheckAccess() Then
            dispatcher.Invoke(DispatcherPriority.Background, action)
        Else
            action()
        End If
    End Sub

    <Extension()>
    Public Sub InvokeAsynchronouslyInBackground(dispatcher As Dispatcher, action As Action)
        ' When the dispatcher is Nothing, the action runs at once on the caller's thread instead
        ' of being queued.
        If dispatcher IsNot Nothing Then
            dispatcher.BeginInvoke(DispatcherPriority.Background, action)
        Else
            action()
        End If
    End Sub

End Module
