' Multi-binding converter that scales a container width by a percentage to size a progress fill.
' It expects the width in the first value and the percentage in the second, and extra values are
' ignored.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Controls
Public Class ProgressWidthConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type,
                            ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values Is Nothing OrElse values.Length < 2 Then
            Return 0.0
        End If

        ' UnsetValue arrives while a source binding has not produced a value yet, so 0 is returned
        ' rather than letting CDbl fail on it.
        If values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue Then
            Return 0.0
        End If

        Dim containerWidth As Double = CDbl(values(0))
        Dim progress As Double = CDbl(values(1))

        ' The result is not clamped: a 200 px container at 50 gives 100, while 120 gives 240,
        ' wider than the container.
        Return containerWidth * (progress / 100.0)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type,
                                ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
