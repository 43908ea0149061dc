' Walks a loaded project graph once and fills writable null properties with empty strings or newly
' created collections and objects. It rejects nulls that cannot be replaced, and enum values with
' no defined member, by throwing InvalidDataException.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

Namespace Helpers
    ''' <summary>
    ''' Defends WPF view models and converters from legacy or malformed project files.
    ''' </summary>
    Public NotInheritable Class ProjectFileValidation
        Private Sub New()
        End Sub

        Public Shared Sub Normalize(root As Object)
            Normalize(root, New HashSet(Of Object)(ReferenceEqualityComparer.Instance))
        End Sub

        Private Shared Sub Normalize(value As Object, visited As HashSet(Of Object))
            ' A null can only arrive here as the root or as a collection item, because null
            ' property values are replaced or skipped before recursing.
            If value Is Nothing Then Throw New InvalidDataException("A project collection contains an empty entry.")
            If TypeOf value Is String OrElse value.GetType().IsValueType OrElse Not visited.Add(value) Then Return

            Dim enumerable = TryCast(value, IEnumerable)
            If enumerable IsNot Nothing Then
                For Each item In enumerable
                    Normalize(item, visited)
                Next
                Return
            End If

            ' Objects that do not implement INotifyPropertyChanged are treated as leaves, and
            ' their properties are not inspected.
            If Not TypeOf value Is INotifyPropertyChanged Then Return

            For Each prop In value.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                If Not prop.CanRead OrElse prop.GetIndexParameters().Length <> 0 Then Continue For
                Dim item = prop.GetValue(value)
                ' A get-only property is still checked and normalized inside, but never replaced.
                If item Is Nothing AndAlso prop.CanWrite Then
                    If prop.PropertyType Is GetType(String) Then
                        prop.SetValue(value, String.Empty)
                    ElseIf GetType(IEnumerable).IsAssignableFrom(prop.PropertyType) OrElse
                        GetType(INotifyPropertyChanged).IsAssignableFrom(prop.PropertyType) Then
                        ' The property's declared type must have a public parameterless
                        ' constructor, otherwise CreateInstance throws.
                        item = Activator.CreateInstance(prop.PropertyType)
                        prop.SetValue(value, item)
                    End If
                ElseIf prop.PropertyType.IsEnum AndAlso Not [Enum].IsDefined(prop.PropertyType, item) Then
                    Throw New InvalidDataException($"Unsupported value for {prop.Name}.")
                End If
                If item IsNot Nothing Then Normalize(item, visited)
            Next
        End Sub
    End Class
End Namespace
