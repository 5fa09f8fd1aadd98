Imports System.Threading
Imports System.Windows.Threading
''' <summary>
''' Helpers that run an action on the application's UI thread.
''' </summary>
Friend Module DispatchService

    ''' <summary>
    ''' Executes the action on the UI dispatcher.
    ''' </summary>
    ''' <param name="action">Action to run on the UI thread</param>
    Public Sub Invoke(action As Action)
        Dim dispatchObject As Dispatcher = If(Application.Current IsNot Nothing, Application.Current.Dispatcher, Nothing)
        ' The action runs inline when there is no application or the caller is already on the UI
        ' thread. Otherwise Invoke blocks the caller until the action has run.
        If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess() Then
            action()
        Else
            dispatchObject.Invoke(action)
        End If
    End Sub

    ''' <summary>
    ''' Executes the action asynchronously on the UI dispatcher.
    ''' </summary>
    ''' <param name="action">Action to run on the UI thread</param>
    Public Sub InvokeAsync(action As Action)
        ' Unlike Invoke, nothing runs when Application.Current is Nothing, and the action is
        ' dropped.
        If Application.Current IsNot Nothing Then
            Dim dispatchObject As Dispatcher = Application.Current.Dispatcher
            If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess() Then
                ' On the UI thread the action runs before this method returns, instead of being
                ' queued.
                action()
            Else
                dispatchObject.InvokeAsync(action)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Executes the action asynchronously on the UI dispatcher(Function that can be used with Await).
    ''' </summary>
    ''' <param name="action">Action to run on the UI thread</param>
    Public Async Function InvokeAsyncFn(action As Action) As Task
        If Application.Current IsNot Nothing Then
            Dim dispatchObject As Dispatcher = Application.Current.Dispatcher
            If dispatchObject Is Nothing OrElse dispatchObject.CheckAccess() Then
                action()
            Else
                ' The returned task completes only after the action has run on the UI thread.
                Await dispatchObject.InvokeAsync(action)
            End If
        End If
    End Function

End Module
