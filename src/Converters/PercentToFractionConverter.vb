Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts a 0-100 percent value to a 0-1 fractional value.
''' Convert: divides by 100. ConvertBack is not supported.
''' Clamps the output to [0, 1] range.
''' </summary>
Public Class PercentToFractionConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert
        ' Nothing shows as an empty bar.
        If value Is Nothing Then Return 0.0
        Dim pct As Double
        ' Going through ToString accepts any numeric type or numeric string; IsFinite rejects NaN
        ' and infinities.
        If Double.TryParse(value.ToString(), NumberStyles.Float, culture, pct) AndAlso Double.IsFinite(pct) Then
            ' e.g. 45 gives 0.45; 150 clamps to 1.0 and -10 to 0.
            Dim fraction As Double = pct / 100.0
            If fraction < 0 Then Return 0.0
            If fraction > 1.0 Then Return 1.0
            Return fraction
        End If
        Return 0.0
    End Function

    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        ' One-way only.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
