Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts a Boolean value to a <see cref="Visibility"/> enumeration value.
''' <c>True</c> maps to <see cref="Visibility.Visible"/> and
''' <c>False</c> maps to <see cref="Visibility.Collapsed"/>.
''' </summary>
Public Class BoolToVisibilityConverter
    Implements IValueConverter

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Nothing and non-Boolean values fall through to Collapsed, so an unset binding hides the
        ' element.
        If TypeOf value Is Boolean AndAlso CBool(value) Then
            Return Visibility.Visible
        End If
        Return Visibility.Collapsed
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        ' Only Visible converts back to True; Hidden, Collapsed and any non-Visibility value give
        ' False.
        Return Visibility.Visible.Equals(value)
    End Function
End Class
End Namespace
