' Wraps adding one task to a task collection as an undoable step. Execute adds the task only if it
' is absent, and Undo removes it, so the pair can run repeatedly as do, undo and redo.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class AddTaskCommand
        Implements IUndoableCommand

        Private ReadOnly _tasks As ObservableCollection(Of TaskItem)
        Private ReadOnly _task As TaskItem

        Public Sub New(ByVal tasks As ObservableCollection(Of TaskItem), ByVal task As TaskItem)
            _tasks = tasks
            _task = task
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                ' Title is read each time the description is requested, so a later rename shows up
                ' here.
                Return $"Add task ""{ _task.Title }"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' The Contains check keeps a repeated Execute from adding the same task twice.
            If Not _tasks.Contains(_task) Then _tasks.Add(_task)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Remove returns False without error if the task is already gone.
            _tasks.Remove(_task)
        End Sub

    End Class

End Namespace
