Imports Phantom_Planner.Models.Enums

Namespace Helpers
    ''' <summary>
    ''' Applies a task status change. Completion completes the task and records the completion time; other status
    ''' changes revert it to open work.
    ''' </summary>
    Public NotInheritable Class TaskStatusTransition
        Private Sub New()
        End Sub

        Public Shared Sub Apply(task As Models.TaskItem, newStatus As TaskStatus)
            task.Status = newStatus

            If newStatus = TaskStatus.Done Then
                ' An existing completion time is kept, so setting Done again does not move it.
                If Not task.CompletedDate.HasValue Then
                    task.CompletedDate = DateTime.Now
                End If
            Else
                ' Every status other than Done clears the completion time.
                task.CompletedDate = Nothing
            End If

            ' StartDate is set once, to the date without time. Leaving InProgress later never
            ' clears it.
            If newStatus = TaskStatus.InProgress AndAlso Not task.StartDate.HasValue Then
                task.StartDate = DateTime.Today
            End If
        End Sub
    End Class
End Namespace
