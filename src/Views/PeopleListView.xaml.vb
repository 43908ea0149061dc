' Keeps the people list's default collection view grouped by department when the view model asks
' for it. On a DataContext change the control subscribes to the new PeopleListViewModel, applies
' its grouping at once and unsubscribes from the old one. Later GroupByDepartment or
' FilteredPeople changes reapply grouping, because each FilteredPeople collection has its own
' default view.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Phantom_Planner.ViewModels

Namespace Views
Partial Public Class PeopleListView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
        AddHandler DataContextChanged, AddressOf OnDataContextChanged
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim newVm = TryCast(e.NewValue, PeopleListViewModel)
        If newVm IsNot Nothing Then
            AddHandler newVm.PropertyChanged, AddressOf OnVmPropertyChanged
            ApplyGrouping(newVm.GroupByDepartment)
        End If

        Dim oldVm = TryCast(e.OldValue, PeopleListViewModel)
        If oldVm IsNot Nothing Then
            RemoveHandler oldVm.PropertyChanged, AddressOf OnVmPropertyChanged
        End If
    End Sub

    Private Sub OnVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "GroupByDepartment" OrElse e.PropertyName = "FilteredPeople" Then
            Dim vm = TryCast(DataContext, PeopleListViewModel)
            If vm IsNot Nothing Then
                ApplyGrouping(vm.GroupByDepartment)
            End If
        End If
    End Sub

    Private Sub ApplyGrouping(groupByDept As Boolean)
        Dim vm = TryCast(DataContext, PeopleListViewModel)
        If vm Is Nothing OrElse vm.FilteredPeople Is Nothing Then Return
        Dim view = CollectionViewSource.GetDefaultView(vm.FilteredPeople)
        If view Is Nothing Then Return
        ' Clearing first stops repeated calls from stacking duplicate groups; with grouping off
        ' the view is left ungrouped.
        view.GroupDescriptions.Clear()
        If groupByDept Then
            ' The property path reaches through each item's Person to its Department.
            view.GroupDescriptions.Add(New PropertyGroupDescription("Person.Department"))
        End If
    End Sub
End Class
End Namespace
