' Binding converter that turns a colour string, such as a hex value or a named colour, into a
' SolidColorBrush. Gray is the fallback for Nothing or unparseable input, and converting back is
' not supported.
Imports System
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Controls
Public Class HexToBrushConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type,
                            ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return Brushes.Gray
        End If

        Try
            ' A failed CStr, text that ColorConverter rejects, or a non-Color result all land in
            ' the Catch, so the binding gets gray instead of an exception.
            Dim parsedColor As Color = CType(ColorConverter.ConvertFromString(CStr(value)), Color)
            Return New SolidColorBrush(parsedColor)
        Catch
            Return Brushes.Gray
        End Try
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type,
                                ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
End Namespace
