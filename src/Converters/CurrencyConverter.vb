Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Formats numeric values as currency strings using a configurable currency symbol.
''' Defaults to "$" when no symbol is specified.
''' </summary>
Public Class CurrencyConverter
    Implements IValueConverter

    ''' <summary>
    ''' The currency symbol to prefix. Defaults to "$" when not set.
    ''' </summary>
    Public Property CurrencySymbol As String = "$"

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' A string ConverterParameter overrides CurrencySymbol for that binding alone.
        Dim symbol As String = If(TryCast(parameter, String), CurrencySymbol)

        If TypeOf value Is Decimal Then
            ' Interpolation formats with the current culture, not the culture argument, e.g.
            ' 1234.5 shows as "$1,234.50" under en-US.
            Return $"{symbol}{CDec(value):N2}"
        End If

        If TypeOf value Is Double Then
            Return $"{symbol}{CDbl(value):N2}"
        End If

        If TypeOf value Is Integer Then
            ' Integers also get two decimals, so 5 shows as "$5.00".
            Return $"{symbol}{CInt(value):N2}"
        End If

        ' Nothing, Long, Single and any other type show as a zero amount.
        Return $"{symbol}0.00"
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        Dim text As String = TryCast(value, String)

        If String.IsNullOrWhiteSpace(text) Then
            ' Clearing the field writes zero back to the source.
            Return Decimal.Zero
        End If

        Dim symbol As String = If(TryCast(parameter, String), CurrencySymbol)
        text = text.Replace(symbol, String.Empty).Trim()

        Dim result As Decimal
        ' NumberStyles.Number accepts thousands separators and a leading sign, parsed with the
        ' culture argument.
        If Decimal.TryParse(text, NumberStyles.Number, culture, result) Then
            Return result
        End If

        ' Unparseable text leaves the source value unchanged.
        Return Binding.DoNothing
    End Function

End Class
End Namespace
