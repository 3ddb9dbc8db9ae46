''' <summary>
''' A command that runs the given action; the views' key bindings and buttons bind to properties of
''' this type (FilterSearchViewModel.UpdatePresetCommand, NewRegistrationViewModel's similarity
''' commands).
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _Execute As Action(Of Object)

    Public Sub New(execute As Action(Of Object))
        _Execute = execute
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
        End AddHandler
        RemoveHandler(value As EventHandler)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _Execute(parameter)
    End Sub
End Class
