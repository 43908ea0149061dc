' Turns numeric percentages into whole-number strings for display and parses edited text back into
' a Double. Convert expects values already on a 0-100 scale, so 42.6 shows as "43%"; ConvertBack
' strips every "%" sign and parses the rest with the binding's culture.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class PercentageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        If TypeOf value Is Double Then
            Return $"{CDbl(value):F0}%"
        End If

        If TypeOf value Is Decimal Then
            Return $"{CDec(value):F0}%"
        End If

        If TypeOf value Is Integer Then
            Return $"{CInt(value)}%"
        End If

        Return "0%"
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        Dim text As String = TryCast(value, String)

        If String.IsNullOrWhiteSpace(text) Then
            ' Blank text maps to zero instead of leaving the source unchanged.
            Return 0.0R
        End If

        text = text.Replace("%", String.Empty).Trim()

        Dim res As Double
        If Double.TryParse(text, NumberStyles.Number, culture, res) Then
            Return res
        End If

        ' Unparseable text, such as "abc%", leaves the source value untouched.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
