Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Phantom_Planner.Models.Enums

Namespace Converters
''' <summary>
''' Supplies the TaskStatusBadge background.
''' </summary>
Public Class StatusToColorConverter
    Implements IValueConverter

    ''' <summary>
    ''' Maps a TaskStatus value to a new SolidColorBrush parsed from a hex string, one per named
    ''' status, and returns the shared transparent brush for anything else; converting back never
    ''' writes a value.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Nothing and values of other types get a transparent brush.
        If TypeOf value IsNot Models.Enums.TaskStatus Then Return Brushes.Transparent

        ' CType unboxes to the enum, so the cases compare underlying numbers; a value such as
        ' CType(99, TaskStatus) passes the type check above yet matches no case.
        Select Case CType(value, Models.Enums.TaskStatus)
            Case Models.Enums.TaskStatus.Backlog
                ' ConvertFromString parses the text on every call and returns Object, hence the
                ' CType to Color, so each conversion builds a fresh brush.
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#6C7086"), Color))
            Case Models.Enums.TaskStatus.ToDo
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), Color))
            Case Models.Enums.TaskStatus.InProgress
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), Color))
            Case Models.Enums.TaskStatus.Review
                ' Review shares its colour with High priority.
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F9E2AF"), Color))
            Case Models.Enums.TaskStatus.Done
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#A6E3A1"), Color))
            Case Models.Enums.TaskStatus.Blocked
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F38BA8"), Color))
            Case Else
                ' Numeric values with no named member fall back to transparent.
                Return Brushes.Transparent
        End Select
    End Function

    ''' <summary>
    ''' Binding.DoNothing leaves a TwoWay binding's source property untouched rather than writing
    ''' anything back.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        ' One-way only.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
