' Edits a Milestone directly through data binding and keeps a snapshot of its starting values so
' Cancel can write them back. The constructor copies the original fields and the link list, then
' wraps each supplied task in a TaskLinkItem whose IsLinked flag reflects the milestone's current
' links. Checkbox changes stay on those wrappers until Save, which rebuilds LinkedTaskIds from
' them. Cancel instead restores every snapshotted field and the original links.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Phantom_Planner.Models

Namespace Views.Dialogs
    ''' <summary>
    ''' Wrapper class for displaying tasks with link status in the Milestone Editor.
    ''' </summary>
    Public Class TaskLinkItem
        Public Property TaskId As Guid
        Public Property Title As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property IsLinked As Boolean
    End Class

    ''' <summary>
    ''' Dialog for editing a milestone's properties and linked tasks.
    ''' </summary>
    Partial Public Class MilestoneEditorDialog
        Inherits Window

        Private ReadOnly _milestone As Milestone
        Private ReadOnly _originalName As String
        Private ReadOnly _originalTargetDate As DateTime
        Private ReadOnly _originalDescription As String
        Private ReadOnly _originalColor As String
        Private ReadOnly _originalLinkedTaskIds As List(Of Guid)

        Public Property AvailableTasks As ObservableCollection(Of TaskLinkItem)

        Public Sub New(milestone As Milestone, allTasks As IEnumerable(Of TaskItem))
            InitializeComponent()

            _milestone = milestone

            ' Store original values for cancel/revert
            _originalName = milestone.Name
            _originalTargetDate = milestone.TargetDate
            _originalDescription = milestone.Description
            _originalColor = milestone.Color
            ' A separate copy is needed because Save and Cancel both clear the milestone's own
            ' list; holding a reference to it would empty the snapshot as well.
            _originalLinkedTaskIds = New List(Of Guid)(milestone.LinkedTaskIds)

            ' Build available tasks list with link status
            Dim taskItems As New ObservableCollection(Of TaskLinkItem)()
            ' Only tasks in allTasks get a row, so a linked ID with no matching task is dropped
            ' when Save rebuilds the links from these rows.
            For Each task In allTasks
                taskItems.Add(New TaskLinkItem With {
                    .TaskId = task.Id,
                    .Title = task.Title,
                    .Status = task.Status.ToString(),
                    .IsLinked = milestone.LinkedTaskIds.Contains(task.Id)
                })
            Next
            AvailableTasks = taskItems
            TaskList.ItemsSource = AvailableTasks
            ' The window binds to the milestone itself, while the task list gets its own item
            ' source.
            DataContext = milestone
        End Sub

        Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
            ' Validate name is not empty
            If String.IsNullOrWhiteSpace(_milestone.Name) Then
                ' A blank or whitespace-only name is reset to the original, and the handler
                ' returns without setting DialogResult or syncing links, so the dialog stays open.
                _milestone.Name = _originalName
                Return
            End If

            ' Sync linked task IDs from checkbox state
            _milestone.LinkedTaskIds.Clear()
            For Each item In AvailableTasks.Where(Function(i) i.IsLinked)
                _milestone.LinkedTaskIds.Add(item.TaskId)
            Next

            DialogResult = True
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
            ' Revert to original values
            _milestone.Name = _originalName
            _milestone.TargetDate = _originalTargetDate
            _milestone.Description = _originalDescription
            _milestone.Color = _originalColor
            ' Clearing and refilling keeps the same list instance rather than replacing it.
            _milestone.LinkedTaskIds.Clear()
            For Each taskId In _originalLinkedTaskIds
                _milestone.LinkedTaskIds.Add(taskId)
            Next

            DialogResult = False
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            DragMove()
        End Sub
    End Class
End Namespace
