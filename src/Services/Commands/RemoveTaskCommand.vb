' An undoable removal of a task from the shared task collection. The task's index is captured on
' Execute and used on Undo, so the task reappears in its original row.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RemoveTaskCommand
        Implements IUndoableCommand

        Private ReadOnly _tasks As ObservableCollection(Of TaskItem)
        Private ReadOnly _task As TaskItem
        Private _index As Integer

        Public Sub New(tasks As ObservableCollection(Of TaskItem), task As TaskItem)
            _tasks = tasks
            _task = task
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Remove task ""{_task.Title}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Reading the index first matters. Once the task is removed, IndexOf would no longer
            ' locate it.
            _index = _tasks.IndexOf(_task)
            _tasks.Remove(_task)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' For example, a task at index 4 in a list that now has 3 items fails the bounds test
            ' and is appended at the end instead.
            If _index >= 0 AndAlso _index <= _tasks.Count Then
                _tasks.Insert(_index, _task)
            Else
                _tasks.Add(_task)
            End If
        End Sub

    End Class

End Namespace
