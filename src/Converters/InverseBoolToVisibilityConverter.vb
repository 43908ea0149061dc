Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts a Boolean value to a <see cref="Visibility"/> enumeration value,
''' inverted from the standard <see cref="BoolToVisibilityConverter"/>.
''' <c>True</c> maps to <see cref="Visibility.Collapsed"/> and
''' <c>False</c> maps to <see cref="Visibility.Visible"/>.
''' </summary>
Public Class InverseBoolToVisibilityConverter
    Implements IValueConverter

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Only Boolean True collapses; Nothing and non-Boolean values leave the element visible.
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return Visibility.Collapsed
        End If
        Return Visibility.Visible
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        ' Only Collapsed converts back to True; Hidden gives False, so Hidden does not round-trip.
        Return Visibility.Collapsed.Equals(value)
    End Function
End Class
End Namespace
