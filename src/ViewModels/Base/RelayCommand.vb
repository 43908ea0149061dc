' Wraps an execute delegate and an optional can-execute predicate as an ICommand. Handlers are not
' kept per command. They attach to CommandManager.RequerySuggested, so WPF re-queries CanExecute
' on its own input triggers, or when RaiseCanExecuteChanged invalidates every command at once.
Imports System.Windows.Input

Namespace ViewModels.Base
''' <summary>
''' A command implementation that relays its functionality to delegate functions.
''' Uses WPF's CommandManager.RequerySuggested for automatic can-execute updates.
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _execute As Action(Of Object)
    Private ReadOnly _canExecute As Predicate(Of Object)

    Public Sub New(execute As Action(Of Object), Optional canExecute As Predicate(Of Object) = Nothing)
        ' A null execute delegate is rejected here, so Execute never needs to check it.
        If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
        _execute = execute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' The empty RaiseEvent block makes raising this event a no-op; re-query notices come only
    ''' through CommandManager.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        ' With no predicate given, the command is always enabled.
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

    ''' <summary>
    ''' Forces re-evaluation of CanExecute across all commands.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        System.Windows.Input.CommandManager.InvalidateRequerySuggested()
    End Sub
End Class
End Namespace
