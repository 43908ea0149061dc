Imports System.Windows
Imports System.Windows.Controls
Imports Phantom_Planner.ViewModels

Namespace Views
Partial Public Class TimelineView
    Inherits UserControl

    ''' <summary>
    ''' Loaded can fire more than once. This flag keeps zoom-to-fit to the first load, so later
    ''' loads keep the user's zoom.
    ''' </summary>
    Private _hasZoomedToFit As Boolean = False

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf OnLoaded
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
        If Not _hasZoomedToFit Then
            ' The flag is set before the checks, so a first load with no view model or zero width
            ' does not retry.
            _hasZoomedToFit = True
            Dim vm = TryCast(DataContext, TimelineViewModel)
            If vm IsNot Nothing AndAlso TimelineScroller.ActualWidth > 0 Then
                vm.ZoomToFit(TimelineScroller.ActualWidth)
            End If
        End If
    End Sub
End Class
End Namespace
