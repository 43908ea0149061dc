' Drives the timeline's scroll viewer from the TimelineViewModel. On the first Loaded it zooms the
' view model to fit the viewer's width. After that it scrolls whenever TodayX changes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Phantom_Planner.ViewModels

Namespace Views
Partial Public Class TimelineView
    Inherits UserControl

    ''' <summary>
    ''' Set before the checks, so zoom-to-fit is tried on the first Loaded only. This holds even if
    ''' no view model or a zero width stopped it then.
    ''' </summary>
    Private _hasZoomedToFit As Boolean = False

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf OnLoaded
        AddHandler DataContextChanged, AddressOf OnDataContextChanged
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim oldVm = TryCast(e.OldValue, TimelineViewModel)
        If oldVm IsNot Nothing Then RemoveHandler oldVm.PropertyChanged, AddressOf OnVmPropertyChanged
        Dim newVm = TryCast(e.NewValue, TimelineViewModel)
        If newVm IsNot Nothing Then AddHandler newVm.PropertyChanged, AddressOf OnVmPropertyChanged
    End Sub

    ''' <summary>
    ''' Whenever the view model raises TodayX, as Scroll to Today does, today's line is brought to
    ''' the middle of the viewport; the viewer clamps an offset past the end.
    ''' </summary>
    Private Sub OnVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = NameOf(TimelineViewModel.TodayX) Then
            Dim vm = TryCast(sender, TimelineViewModel)
            If vm IsNot Nothing Then
                ' With TodayX at 1200 and a viewport 800 wide, the offset is 1200 - 400 = 800.
                ' Math.Max keeps the offset from going negative for dates near the start.
                TimelineScroller.ScrollToHorizontalOffset(Math.Max(0, vm.TodayX - TimelineScroller.ViewportWidth / 2))
            End If
        End If
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        If Not _hasZoomedToFit Then
            _hasZoomedToFit = True
            Dim vm = TryCast(DataContext, TimelineViewModel)
            If vm IsNot Nothing AndAlso TimelineScroller.ActualWidth > 0 Then
                vm.ZoomToFit(TimelineScroller.ActualWidth)
            End If
        End If
    End Sub
End Class
End Namespace
