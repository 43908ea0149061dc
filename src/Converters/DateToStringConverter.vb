Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Formats <see cref="Date"/> or nullable Date values to a string
''' using a configurable date format. The target format can be supplied
''' via the ConverterParameter or configured as a default.
''' </summary>
Public Class DateToStringConverter
    Implements IValueConverter

    ''' <summary>
    ''' A string ConverterParameter replaces this format for one binding.
    ''' </summary>
    Public Property Format As String = "MM/dd/yyyy"

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        Dim fmt As String = If(TryCast(parameter, String), Me.Format)

        If TypeOf value Is Date Then
            Dim d As Date = CType(value, Date)
            ' Date.MinValue, the default of an unset Date, shows as blank.
            If d = Date.MinValue Then Return String.Empty
            ' In a custom format "/" is replaced by the culture's date separator.
            Return d.ToString(fmt, culture)
        End If

        ' Nullable dates with no value, or holding MinValue, show as blank like an unset Date.
        If TypeOf value Is Date? Then
            Dim nd As Date? = CType(value, Date?)
            If Not nd.HasValue OrElse nd.Value = Date.MinValue Then Return String.Empty
            Return nd.Value.ToString(fmt, culture)
        End If

        Return String.Empty
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        Dim text As String = TryCast(value, String)
        ' Blank text writes Nothing back, which clears a nullable Date source.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim result As Date
        If Date.TryParse(text, culture, DateTimeStyles.None, result) Then
            Return result
        End If

        ' Unparseable text leaves the source value unchanged.
        Return Binding.DoNothing
    End Function

End Class
End Namespace
