Imports System.Windows.Input

''' <summary>
''' Command that runs the given action with the command parameter (the plate list's context menu,
''' FilterSearchViewModel.UpdatePresetCommand, NewRegistrationViewModel's similarity commands). It
''' can always execute, so CanExecuteChanged is never raised.
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _Execute As Action(Of Object)

    Public Sub New(execute As Action(Of Object))
        _Execute = execute
    End Sub

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _Execute(parameter)
    End Sub
End Class
