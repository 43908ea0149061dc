Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports Phantom_Planner.Models

Namespace Converters
''' <summary>
''' Converts a person GUID (or collection of GUIDs) to a display name (or names)
''' by looking up the People collection.
''' </summary>
Public Class GuidToPersonNameConverter
    Implements IValueConverter

    ''' <summary>
    ''' Static reference to the People collection for lookup.
    ''' </summary>
    Public Shared Property People As ObservableCollection(Of Person)

    ''' <inheritdoc/>
    Public Function Convert(value As Object, targetType As Type,
                            parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.Convert

        ' Until People is assigned, every id shows as blank.
        If People Is Nothing Then Return String.Empty

        ' Single GUID
        If TypeOf value Is Guid Then
            Dim id As Guid = CType(value, Guid)
            ' A linear search on each conversion; it runs only when the binding re-evaluates, so
            ' edits to People alone do not refresh shown names.
            Dim found = People.FirstOrDefault(Function(p) p.Id = id)
            If found IsNot Nothing Then
                ' Trim drops the stray space when FirstName or LastName is empty.
                Return $"{found.FirstName} {found.LastName}".Trim()
            End If
            Return String.Empty
        End If

        ' List of GUIDs (multi-select)
        Dim guids = TryCast(value, List(Of Guid))
        ' Only List(Of Guid) is recognised; arrays and other collections of ids show as blank.
        If guids IsNot Nothing Then
            ' Unknown ids are skipped, list order is kept, and duplicate ids repeat the name.
            Dim names = guids.
                Select(Function(id) People.FirstOrDefault(Function(p) p.Id = id)).
                Where(Function(p) p IsNot Nothing).
                Select(Function(p) $"{p.FirstName} {p.LastName}".Trim())
            ' An empty list, or one with no known ids, gives an empty string.
            Return String.Join(", ", names)
        End If

        Return String.Empty
    End Function

    ''' <inheritdoc/>
    Public Function ConvertBack(value As Object, targetType As Type,
                                parameter As Object, culture As CultureInfo) As Object _
            Implements IValueConverter.ConvertBack
        ' One-way only; names are never converted back to ids.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
