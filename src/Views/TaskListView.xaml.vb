Imports System.Windows.Controls
Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels

Namespace Views
Partial Public Class TaskListView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub TaskSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim vm = TryCast(DataContext, TaskListViewModel)
        Dim grid = TryCast(sender, DataGrid)
        If vm Is Nothing OrElse grid Is Nothing Then Return

        ' DataGrid.SelectedItems is read-only and cannot be bound, so the list is rebuilt from the
        ' grid on every change; clearing first drops rows that were deselected.
        vm.SelectedTasks.Clear()
        For Each item As TaskItem In grid.SelectedItems
            vm.SelectedTasks.Add(item)
        Next
    End Sub
End Class
End Namespace
