' An undoable status change for a task whose card moves between Kanban columns. Unlike the
' status-change command, the caller supplies the old status, so this can be built after the task
' has already moved.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class MoveKanbanCardCommand
        Implements IUndoableCommand

        Private ReadOnly _task As TaskItem
        Private ReadOnly _oldStatus As TaskStatus
        Private ReadOnly _newStatus As TaskStatus

        Public Sub New(task As TaskItem, oldStatus As TaskStatus, newStatus As TaskStatus)
            _task = task
            _oldStatus = oldStatus
            _newStatus = newStatus
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Move ""{_task.Title}"" to {_newStatus}"
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Reassigning the same status is idempotent. Executing on a card already in the new
            ' column changes nothing visible.
            _task.Status = _newStatus
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _task.Status = _oldStatus
        End Sub

    End Class

End Namespace
