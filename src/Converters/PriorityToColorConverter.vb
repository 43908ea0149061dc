' Maps a TaskPriority to a solid brush for colour-coding, with one fixed hex colour for each level
' from None to Critical. Values that are not a TaskPriority, and priorities outside the five
' listed cases, get a transparent brush; ConvertBack is not supported.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media
Imports Phantom_Planner.Models.Enums

Namespace Converters
Public Class PriorityToColorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Guards the cast below, so Nothing or any other type falls back to transparent instead of
        ' throwing.
        If TypeOf value IsNot TaskPriority Then Return Brushes.Transparent

        Select Case CType(value, TaskPriority)
            Case TaskPriority.None
                ' Each call parses the hex string and builds a new brush, so every converted
                ' binding gets its own instance.
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#9399B2"), Color))
            Case TaskPriority.Low
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#94E2D5"), Color))
            Case TaskPriority.Medium
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#89B4FA"), Color))
            Case TaskPriority.High
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F9E2AF"), Color))
            Case TaskPriority.Critical
                Return New SolidColorBrush(CType(ColorConverter.ConvertFromString("#F38BA8"), Color))
            Case Else
                Return Brushes.Transparent
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
