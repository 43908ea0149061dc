' Copies the grid's multi-selection into the view model. It also groups the FilteredTasks default
' view by the property that the GroupBy string names. Each DataContext change moves the
' PropertyChanged subscription from the old view model to the new one. After that, changes to
' GroupBy or FilteredTasks trigger regrouping.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels

Namespace Views
Partial Public Class TaskListView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        AddHandler DataContextChanged, AddressOf OnDataContextChanged
    End Sub

    Private Sub TaskSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim vm = TryCast(DataContext, TaskListViewModel)
        Dim grid = TryCast(sender, DataGrid)
        If vm Is Nothing OrElse grid Is Nothing Then Return

        ' Rebuilding from scratch avoids tracking added and removed items separately. The loop
        ' converts every selected grid item to TaskItem, so each must be one.
        vm.SelectedTasks.Clear()
        For Each item As TaskItem In grid.SelectedItems
            vm.SelectedTasks.Add(item)
        Next
    End Sub

    ''' <summary>GroupBy is applied again to each new view model, as PeopleListView does.</summary>
    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim oldVm = TryCast(e.OldValue, TaskListViewModel)
        ' The old view model is detached first, so a replaced view model no longer triggers
        ' regrouping here.
        If oldVm IsNot Nothing Then RemoveHandler oldVm.PropertyChanged, AddressOf OnVmPropertyChanged
        Dim newVm = TryCast(e.NewValue, TaskListViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnVmPropertyChanged
            ApplyGrouping()
        End If
    End Sub

    Private Sub OnVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Each filter pass makes a new FilteredTasks, whose default view has no groups yet.
        If e.PropertyName = "GroupBy" OrElse e.PropertyName = "FilteredTasks" Then ApplyGrouping()
    End Sub

    ''' <summary>Groups the default view of FilteredTasks on the chosen property; "None" groups nothing.</summary>
    Private Sub ApplyGrouping()
        Dim vm = TryCast(DataContext, TaskListViewModel)
        If vm Is Nothing OrElse vm.FilteredTasks Is Nothing Then Return
        Dim view = CollectionViewSource.GetDefaultView(vm.FilteredTasks)
        If view Is Nothing Then Return
        view.GroupDescriptions.Clear()
        ' GroupBy is used directly as a property path. For example, "Status" groups tasks by their
        ' Status values, while an empty string or "None" leaves them ungrouped.
        If Not String.IsNullOrEmpty(vm.GroupBy) AndAlso vm.GroupBy <> "None" Then
            view.GroupDescriptions.Add(New PropertyGroupDescription(vm.GroupBy))
        End If
    End Sub
End Class
End Namespace
