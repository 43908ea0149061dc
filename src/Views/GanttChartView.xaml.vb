Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Phantom_Planner.ViewModels

Namespace Views
    ''' <summary>
    ''' Code-behind for GanttChartView. Handles scroll synchronization between frozen header/labels
    ''' and the main timeline, PNG export via RenderTargetBitmap, rescheduling by dragging a task
    ''' bar, and initial zoom-to-fit on first load.
    ''' </summary>
    Partial Public Class GanttChartView
        Inherits UserControl

        ''' <summary>Prevents re-running zoom-to-fit on subsequent reloads (e.g. layout changes).</summary>
        Private _hasZoomedToFit As Boolean = False

        Public Sub New()
            InitializeComponent()

            ' Sync scrolling: when the timeline scrolls, update the frozen header and labels
            AddHandler TimelineScroller.ScrollChanged, AddressOf OnTimelineScrollChanged

            ' Listen for DataContext changes to wire up the ExportPngRequested handler
            AddHandler Me.DataContextChanged, AddressOf OnDataContextChanged

            ' Zoom to fit on first load so the entire date range is visible
            AddHandler Me.Loaded, AddressOf OnLoaded
        End Sub

        ''' <summary>
        ''' On first load, zooms the Gantt chart to fit the full date range
        ''' within the viewport width.
        ''' </summary>
        Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
            ' The flag is set before the width check. If the first load sees a width of 0,
            ' zoom-to-fit is never tried again.
            If Not _hasZoomedToFit Then
                _hasZoomedToFit = True
                Dim vm = TryCast(DataContext, GanttChartViewModel)
                If vm IsNot Nothing AndAlso TimelineScroller.ActualWidth > 0 Then
                    ' Gets the viewport width in device-independent units, not the full scrollable
                    ' width.
                    vm.ZoomToFit(TimelineScroller.ActualWidth)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Synchronizes horizontal/vertical scroll offsets from the timeline to the header and label scrollers.
        ''' </summary>
        Private Sub OnTimelineScrollChanged(sender As Object, e As ScrollChangedEventArgs)
            ' The header follows only horizontal scrolling and the labels only vertical, to match
            ' the scroll bars disabled on each in the XAML.
            HeaderScroller.ScrollToHorizontalOffset(TimelineScroller.HorizontalOffset)
            LabelScroller.ScrollToVerticalOffset(TimelineScroller.VerticalOffset)
        End Sub

        ''' <summary>
        ''' Detects when the view model is attached or replaced and subscribes to PropertyChanged
        ''' for export requests.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            Dim vm = TryCast(e.NewValue, GanttChartViewModel)
            If vm IsNot Nothing Then
                AddHandler vm.PropertyChanged, AddressOf OnVmPropertyChanged
            End If

            Dim oldVm = TryCast(e.OldValue, GanttChartViewModel)
            If oldVm IsNot Nothing Then
                ' Unhooking the old view model stops a replaced one from still starting exports.
                RemoveHandler oldVm.PropertyChanged, AddressOf OnVmPropertyChanged
            End If
        End Sub

        ''' <summary>
        ''' Handles ViewModel signals: PNG export and scroll-to-today requests.
        ''' </summary>
        Private Sub OnVmPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = NameOf(GanttChartViewModel.ExportPngRequested) Then
                Dim vm = TryCast(sender, GanttChartViewModel)
                ' Acts only when the flag is True. Setting it back to False raises the event but
                ' starts no export.
                If vm IsNot Nothing AndAlso vm.ExportPngRequested Then
                    ExportAsPng()
                End If
            ElseIf e.PropertyName = NameOf(GanttChartViewModel.ScrollToTodayRequested) Then
                Dim vm = TryCast(sender, GanttChartViewModel)
                ' Today's line is brought to the middle of the viewport; the viewer clamps an
                ' offset past the end of the timeline.
                If vm IsNot Nothing AndAlso vm.ScrollToTodayRequested Then
                    TimelineScroller.ScrollToHorizontalOffset(Math.Max(0, vm.TodayX - TimelineScroller.ViewportWidth / 2))
                End If
            End If
        End Sub


        ''' <summary>The left edge of the bar being dragged, and the mouse X where the drag began.</summary>
        Private _dragStartLeft As Double
        Private _dragStartX As Double

        ''' <summary>Starts dragging a task bar sideways; phase bars don't move.</summary>
        Private Sub Bar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            Dim bar = DirectCast(sender, FrameworkElement)
            Dim row = TryCast(bar.DataContext, GanttRowItem)
            If row Is Nothing OrElse row.IsPhaseRow Then Return
            _dragStartLeft = Canvas.GetLeft(bar)
            _dragStartX = e.GetPosition(TimelineScroller).X
            bar.CaptureMouse()
            e.Handled = True
        End Sub

        Private Sub Bar_MouseMove(sender As Object, e As MouseEventArgs)
            Dim bar = DirectCast(sender, FrameworkElement)
            If Not bar.IsMouseCaptured Then Return
            bar.SetCurrentValue(Canvas.LeftProperty, _dragStartLeft + e.GetPosition(TimelineScroller).X - _dragStartX)
        End Sub

        ''' <summary>
        ''' On release, the task moves by the whole number of days nearest to the drag and keeps
        ''' its length. A drag under half a day puts the bar back and changes nothing.
        ''' </summary>
        Private Sub Bar_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            Dim bar = DirectCast(sender, FrameworkElement)
            If Not bar.IsMouseCaptured Then Return
            bar.ReleaseMouseCapture()
            Dim row = TryCast(bar.DataContext, GanttRowItem)
            Dim vm = TryCast(DataContext, GanttChartViewModel)
            If row Is Nothing OrElse vm Is Nothing Then Return
            Dim days = Math.Round((vm.XToDate(Canvas.GetLeft(bar)) - vm.XToDate(_dragStartLeft)).TotalDays,
                                  MidpointRounding.AwayFromZero)
            If days = 0 Then
                bar.SetCurrentValue(Canvas.LeftProperty, _dragStartLeft)
                Return
            End If
            vm.RescheduleTaskCommand.Execute(New RescheduleArgs With {
                .TaskId = row.TaskId,
                .NewStartDate = row.Task.StartDate.Value.AddDays(days),
                .NewEndDate = row.Task.DueDate.Value.AddDays(days)
            })
        End Sub

        ''' <summary>
        ''' Saves the Gantt chart to PNG by rendering the Timeline ScrollViewer.
        ''' Forces a Layout measure+arrange using ExtentWidth/ExtentHeight so the entire scrollable
        ''' content is captured regardless of viewport size.
        ''' </summary>
        Private Sub ExportAsPng()
            Dim dialog As New Microsoft.Win32.SaveFileDialog()
            dialog.Filter = "PNG Image (*.png)|*.png"
            dialog.FileName = "gantt-chart.png"

            ' ShowDialog returns a nullable Boolean, so a cancel or Nothing both skip the export.
            If dialog.ShowDialog() = True Then
                ' Force a full layout pass so the content fills the entire scroll extent
                Dim contentSize = New Size(TimelineScroller.ExtentWidth, TimelineScroller.ExtentHeight)
                ' Measuring and arranging at the extent size makes the viewer lay out the whole
                ' content. Without it only the visible viewport would render.
                TimelineScroller.Measure(contentSize)
                TimelineScroller.Arrange(New Rect(contentSize))

                ' Render the full extent to a bitmap
                Dim dpi As Double = 96.0
                ' At 96 DPI one unit is one pixel, and CInt rounds. For example, an extent of
                ' 2400.4 × 610.6 gives a 2400 × 611 bitmap.
                Dim renderBitmap As New RenderTargetBitmap(CInt(contentSize.Width), CInt(contentSize.Height),
                                                           dpi, dpi, PixelFormats.Pbgra32)
                renderBitmap.Render(TimelineScroller)

                ' Save to PNG
                Dim encoder As New PngBitmapEncoder()
                encoder.Frames.Add(BitmapFrame.Create(renderBitmap))
                ' File.Create replaces any existing file at that path.
                Using fs As IO.FileStream = IO.File.Create(dialog.FileName)
                    encoder.Save(fs)
                End Using

                ' Restore the original measure to avoid layout corruption
                TimelineScroller.InvalidateMeasure()
            End If
        End Sub

    End Class
End Namespace
