Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.ComponentModel

Namespace Helpers
''' <summary>
''' Provides drag-and-drop utility methods for Kanban board functionality.
''' </summary>
Public Class DragDropHelper
    ''' <summary>
    ''' DependencyProperty that attaches drag-source behaviour to a UIElement.
    ''' Set to True on an element in XAML to enable drag start detection.
    ''' </summary>
    Public Shared ReadOnly IsDragSourceProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsDragSource", GetType(Boolean),
            GetType(DragDropHelper), New PropertyMetadata(False, AddressOf OnIsDragSourceChanged))

    ''' <summary>Gets the IsDragSource attached property value.</summary>
    Public Shared Function GetIsDragSource(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsDragSourceProperty))
    End Function

    ''' <summary>Sets the IsDragSource attached property value.</summary>
    Public Shared Sub SetIsDragSource(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsDragSourceProperty, value)
    End Sub

    ''' <summary>
    ''' The change callback runs only when the value actually changes, so handlers are never added
    ''' twice to one element.
    ''' </summary>
    Private Shared Sub OnIsDragSourceChanged(d As DependencyObject,
                                              e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        ' Non-UIElement targets are ignored.
        If element Is Nothing Then Return

        If CBool(e.NewValue) Then
            ' Preview events tunnel, so a press is seen before child controls such as buttons
            ' handle it.
            AddHandler element.PreviewMouseLeftButtonDown, AddressOf OnDragSourceMouseDown
            AddHandler element.PreviewMouseMove, AddressOf OnDragSourceMouseMove
        Else
            ' Removes the same shared handlers added above.
            RemoveHandler element.PreviewMouseLeftButtonDown, AddressOf OnDragSourceMouseDown
            RemoveHandler element.PreviewMouseMove, AddressOf OnDragSourceMouseMove
        End If
    End Sub

    ''' <summary>
    ''' Drag state is shared across all drag sources, so only one drag can be tracked at a time.
    ''' </summary>
    Private Shared _dragStartPoint As Point
    Private Shared Sub OnDragSourceMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Positions are relative to the window root, the same reference used in the move handler,
        ' so the difference is in one space.
        _dragStartPoint = e.GetPosition(Nothing)
        _isDragging = False
        ' With nested drag sources, tunnelling runs the innermost element's handler last, so it
        ' becomes the dragged element.
        _draggedElement = TryCast(sender, UIElement)
    End Sub

    Private Shared _isDragging As Boolean = False
    Private Shared _draggedElement As UIElement = Nothing
    Private Shared Sub OnDragSourceMouseMove(sender As Object, e As MouseEventArgs)
        ' Releasing the button cancels the pending drag.
        If e.LeftButton <> MouseButtonState.Pressed Then
            _isDragging = False
            _draggedElement = Nothing
            Return
        End If

        ' DoDragDrop blocks while the drag runs; this guard stops moves raised during it from
        ' starting a second drag.
        If _isDragging OrElse _draggedElement Is Nothing Then Return

        Dim position As Point = e.GetPosition(Nothing)
        Dim diff As Vector = _dragStartPoint - position

        ' No drag starts until movement exceeds the system threshold on at least one axis, so
        ' small jitter during a click is ignored.
        If Math.Abs(diff.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
           Math.Abs(diff.Y) < SystemParameters.MinimumVerticalDragDistance Then
            Return
        End If

        _isDragging = True
        ' Retrieve data context from the dragged element
        Dim fe = TryCast(_draggedElement, FrameworkElement)
        ' Elements with no DataContext never start a drag.
        If fe?.DataContext IsNot Nothing Then
            ' The "KanbanTask" format must match the key read in GetDraggedTask.
            Dim data As Object = New DataObject("KanbanTask", fe.DataContext)
            ' Returns only after the drop completes or is cancelled.
            DragDrop.DoDragDrop(_draggedElement, data, DragDropEffects.Move)
        End If
        ' Cleared after the drop so the next press can start a new drag.
        _isDragging = False
    End Sub

    ''' <summary>
    ''' Retrieves the dragged task from the drag event args data object.
    ''' </summary>
    ''' <param name="e">The drag event args to extract the task from.</param>
    ''' <returns>The dragged task object, or Nothing if no task is present.</returns>
    Public Shared Function GetDraggedTask(e As DragEventArgs) As Object
        ' Drags in other formats, such as files, yield Nothing.
        If e.Data.GetDataPresent("KanbanTask") Then
            Return e.Data.GetData("KanbanTask")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' DependencyProperty that attaches drop-target behaviour to a UIElement.
    ''' Set to True on an element in XAML to enable drop detection.
    ''' </summary>
    Public Shared ReadOnly IsDropTargetProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsDropTarget", GetType(Boolean),
            GetType(DragDropHelper), New PropertyMetadata(False, AddressOf OnIsDropTargetChanged))

    ''' <summary>Gets the IsDropTarget attached property value.</summary>
    Public Shared Function GetIsDropTarget(obj As DependencyObject) As Boolean
        Return CBool(obj.GetValue(IsDropTargetProperty))
    End Function

    ''' <summary>Sets the IsDropTarget attached property value.</summary>
    Public Shared Sub SetIsDropTarget(obj As DependencyObject, value As Boolean)
        obj.SetValue(IsDropTargetProperty, value)
    End Sub

    Private Shared Sub OnIsDropTargetChanged(d As DependencyObject,
                                              e As DependencyPropertyChangedEventArgs)
        Dim element As UIElement = TryCast(d, UIElement)
        If element Is Nothing Then Return

        If CBool(e.NewValue) Then
            ' Only AllowDrop is set; no Drop handler is attached here.
            element.AllowDrop = True
        Else
            element.AllowDrop = False
        End If
    End Sub

End Class
End Namespace
