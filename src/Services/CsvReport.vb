Imports System.Globalization

Namespace Services

    ''' <summary>
    ''' Small CSV helper that keeps quoting in one place.
    ''' </summary>
    Public NotInheritable Class CsvReport

        ''' <summary>
        ''' Private constructor, so the class is used only through the shared Row method.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Joins values into a single CSV row. Every cell is quoted, with
        ''' embedded quotes doubled, and values rendered with the Invariant
        ''' culture so numbers and dates are stable regardless of the system
        ''' locale.
        ''' </summary>
        Public Shared Function Row(ParamArray values() As Object) As String
            Return String.Join(",", values.Select(
                Function(value)
                    ' IFormattable values use the invariant culture, so 1234.5 stays 1234.5 on any
                    ' locale. Other values use ToString, and Nothing gives an empty cell.
                    Dim formattable = TryCast(value, IFormattable)
                    Dim text = If(value Is Nothing, String.Empty,
                                  If(formattable IsNot Nothing,
                                     formattable.ToString(Nothing, CultureInfo.InvariantCulture),
                                     value.ToString()))
                    ' Example: a value He said "hi" becomes "He said ""hi""".
                    Return """" & text.Replace("""", """""") & """"
                End Function))
        End Function

    End Class

End Namespace
