Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Converts between an enum value and a <see cref="Boolean"/>
''' by comparing the enum against the converter parameter.
''' </summary>
''' <remarks>
''' Convert: returns true when the enum value's string matches the parameter;
''' ConvertBack: when true, parses the parameter into the target enum type.
''' </remarks>
Public Class EnumToBoolConverter
    Implements IValueConverter

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Compares names case-insensitively, so parameter "done" matches Done.
        Dim match As Boolean = value IsNot Nothing AndAlso
                               parameter IsNot Nothing AndAlso
                               String.Equals(value.ToString(), parameter.ToString(),
                                             StringComparison.OrdinalIgnoreCase)

        ' Visibility targets get Visible or Collapsed, so the converter can drive visibility
        ' directly.
        If targetType Is GetType(Visibility) Then
            Return If(match, Visibility.Visible, Visibility.Collapsed)
        End If

        Return match
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack

        ' Only True writes back; an unchecked radio button returns DoNothing so it does not
        ' overwrite the value another button just set.
        If TypeOf value Is Boolean AndAlso CBool(value) AndAlso parameter IsNot Nothing Then
            ' Nullable enum targets are parsed into their underlying enum.
            Dim enumType As Type = If(Nullable.GetUnderlyingType(targetType), targetType)
            If enumType.IsEnum Then
                ' The parse ignores case, as Convert's comparison does.
                Return [Enum].Parse(enumType, parameter.ToString(), True)
            End If
        End If

        Return Binding.DoNothing
    End Function
End Class
End Namespace
