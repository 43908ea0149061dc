' Records a task status change so it can be reversed. The constructor snapshots the task's current
' status, Execute applies the new status and Undo restores the snapshot.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class ChangeTaskStatusCommand
        Implements IUndoableCommand

        Private ReadOnly _task As TaskItem
        Private ReadOnly _newStatus As TaskStatus
        Private ReadOnly _oldStatus As TaskStatus

        Public Sub New(task As TaskItem, newStatus As TaskStatus)
            _task = task
            ' The status is captured at construction, so the command must be built before the task
            ' is changed. Built afterward, Undo would restore the already-new value.
            _oldStatus = task.Status
            _newStatus = newStatus
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Change ""{_task.Title}"" to {_newStatus}"
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            _task.Status = _newStatus
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _task.Status = _oldStatus
        End Sub

    End Class

End Namespace
