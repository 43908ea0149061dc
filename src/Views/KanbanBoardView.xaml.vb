Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels
Imports Phantom_Planner.Helpers

Namespace Views
    ''' <summary>
    ''' Code-behind for the Kanban board view. Handles drag-over visual highlighting
    ''' and drop detection for moving tasks between columns.
    ''' </summary>
    Partial Public Class KanbanBoardView
        Inherits UserControl

        Public Sub New()
            InitializeComponent()

            ' Attaching DragOver and Drop to the root ScrollViewer so the entire board area
            ' (including empty column space and header regions) is a valid drop target.
            AddHandler ColumnsScrollViewer.DragOver, AddressOf Board_DragOver
            ' AllowDrop and the Transparent background in the XAML make the empty board space
            ' hit-testable, so drops land there too.
            AddHandler ColumnsScrollViewer.Drop, AddressOf Board_Drop
            AddHandler ColumnsScrollViewer.DragLeave, AddressOf Board_DragLeave
        End Sub

        ''' <summary>
        ''' Shows a drop indicator when a Kanban task payload is dragged over the board.
        ''' </summary>
        Private Sub Board_DragOver(sender As Object, e As DragEventArgs)
            ' Only the "KanbanTask" data format is accepted. Any other payload shows no drop
            ' effect.
            If e.Data.GetDataPresent("KanbanTask") Then
                e.Effects = DragDropEffects.Move
                Dim targetVm = FindColumnVmAtPoint(e.GetPosition(Me))
                HighlightColumns(targetVm)
            Else
                e.Effects = DragDropEffects.None
            End If
            ' Marked handled so no outer handler overrides the effect set here.
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Clears drop target highlights when the drag leaves the board.
        ''' </summary>
        Private Sub Board_DragLeave(sender As Object, e As DragEventArgs)
            ' DragLeave bubbles, so it also fires when crossing child elements. The next DragOver
            ' restores the highlight.
            HighlightColumns(Nothing)
        End Sub

        ''' <summary>
        ''' Handles the drop event by determining the target column from the drop point
        ''' and executing the MoveTaskCommand if the drop is valid.
        ''' </summary>
        Private Sub Board_Drop(sender As Object, e As DragEventArgs)
            ' Cleared first, so the highlight goes away even when the drop is rejected.
            HighlightColumns(Nothing)
            Dim task = TryCast(DragDropHelper.GetDraggedTask(e), TaskItem)
            Dim targetVm = FindColumnVmAtPoint(e.GetPosition(Me))
            Dim vm = TryCast(DataContext, KanbanBoardViewModel)
            If task IsNot Nothing AndAlso targetVm IsNot Nothing AndAlso vm IsNot Nothing Then
                vm.MoveTaskCommand.Execute(New MoveTaskArgs(task, targetVm.Status))
            End If
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Hit-tests the board at the given point and returns the KanbanColumnViewModel
        ''' for the nearest ancestor column, or Nothing if the point is not over any column.
        ''' </summary>
        Private Function FindColumnVmAtPoint(point As Point) As KanbanColumnViewModel
            ' Walks up from the topmost hit element until a DataContext is a column view model.
            ' Elements with other DataContexts are skipped, and reaching the root returns Nothing.
            Dim hit = TryCast(Me.InputHitTest(point), DependencyObject)
            While hit IsNot Nothing
                If TypeOf hit Is FrameworkElement Then
                    Dim vm = TryCast(CType(hit, FrameworkElement).DataContext, KanbanColumnViewModel)
                    If vm IsNot Nothing Then Return vm
                End If
                hit = VisualTreeHelper.GetParent(hit)
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets IsDropTarget=True on the column matching targetVm and False on all others.
        ''' </summary>
        Private Sub HighlightColumns(targetVm As KanbanColumnViewModel)
            Dim vm = TryCast(Me.DataContext, KanbanBoardViewModel)
            If vm Is Nothing Then Return
            For Each col In vm.Columns
                ' Matched by reference. Passing Nothing clears every column.
                col.IsDropTarget = (col Is targetVm)
            Next
        End Sub

    End Class
End Namespace
