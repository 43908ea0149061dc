' An undoable change of a task's start and due dates as one step. The constructor snapshots both
' current dates, Execute writes the new pair together and Undo writes back the old pair.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RescheduleGanttTaskCommand
        Implements IUndoableCommand

        Private ReadOnly _task As TaskItem
        Private ReadOnly _oldStart As Date?
        Private ReadOnly _oldEnd As Date?
        Private ReadOnly _newStart As Date?
        Private ReadOnly _newEnd As Date?

        Public Sub New(task As TaskItem, newStart As Date?, newEnd As Date?)
            _task = task
            ' Both dates are nullable and are copied as they stand, so an undated task returns to
            ' having no dates on Undo. The snapshot happens at construction, before any change.
            _oldStart = task.StartDate
            _oldEnd = task.DueDate
            _newStart = newStart
            _newEnd = newEnd
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Reschedule ""{_task.Title}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Start is set before due. Any property logic that compares the two will momentarily
            ' see the new start with the old due date.
            _task.StartDate = _newStart
            _task.DueDate = _newEnd
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _task.StartDate = _oldStart
            _task.DueDate = _oldEnd
        End Sub

    End Class

End Namespace
