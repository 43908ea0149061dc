' Watches a whole object graph for edits and reports each one through a single callback. Observe
' walks the graph from the root, hooking CollectionChanged on observable collections and
' PropertyChanged on notifying objects. It records every hooked source so Dispose can unhook it
' later. On any notification, Changed unhooks everything and walks again from the root, so newly
' added or replaced objects get hooked and removed ones are dropped. It then calls the callback.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Reflection

Namespace Helpers
    ''' <summary>
    ''' Subscribes to notifications for the entire project object graph so edits
    ''' made in sidebars and modal table dialogs mark the project as modified.
    ''' </summary>
    Public NotInheritable Class ProjectChangeTracker
        Implements IDisposable

        Private ReadOnly _root As Object
        Private ReadOnly _onChanged As Action
        ''' <summary>
        ''' These sets compare by reference, so objects that override Equals are still hooked
        ''' exactly once each.
        ''' </summary>
        Private ReadOnly _properties As New HashSet(Of INotifyPropertyChanged)(ReferenceEqualityComparer.Instance)
        Private ReadOnly _collections As New HashSet(Of INotifyCollectionChanged)(ReferenceEqualityComparer.Instance)
        ''' <summary>
        ''' Set while Changed runs, so notifications raised during the rewalk or the callback do not
        ''' start another rebuild.
        ''' </summary>
        Private _notifying As Boolean

        Public Sub New(root As Object, onChanged As Action)
            _root = root
            _onChanged = onChanged
            Observe(root, New HashSet(Of Object)(ReferenceEqualityComparer.Instance))
        End Sub

        Private Sub Observe(value As Object, visited As HashSet(Of Object))
            ' Strings are enumerable, so they are excluded here rather than walked character by
            ' character.
            If value Is Nothing OrElse TypeOf value Is String OrElse value.GetType().IsValueType Then Return
            ' The visited set stops cycles and shared references from being walked twice.
            If Not visited.Add(value) Then Return

            Dim collection = TryCast(value, INotifyCollectionChanged)
            If collection IsNot Nothing AndAlso _collections.Add(collection) Then
                AddHandler collection.CollectionChanged, AddressOf CollectionChanged
            End If

            Dim enumerable = TryCast(value, IEnumerable)
            If enumerable IsNot Nothing Then
                For Each item In enumerable
                    Observe(item, visited)
                Next
                ' Collections are walked for their items only, and their own properties are not
                ' followed.
                Return
            End If

            Dim notifier = TryCast(value, INotifyPropertyChanged)
            If notifier IsNot Nothing Then
                If _properties.Add(notifier) Then AddHandler notifier.PropertyChanged, AddressOf PropertyChanged
                For Each prop In value.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                    ' Only settable, non-indexed properties are followed, so get-only properties
                    ' are not descended into.
                    If prop.CanRead AndAlso prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then
                        Observe(prop.GetValue(value), visited)
                    End If
                Next
            End If
        End Sub

        Private Sub PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Changed()
        End Sub

        Private Sub CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Changed()
        End Sub

        Private Sub Changed()
            If _notifying Then Return
            _notifying = True
            Try
                ' Unhooks everything first so the rewalk starts from empty sets; without this,
                ' handlers on objects no longer in the graph would stay attached.
                Dispose()
                Observe(_root, New HashSet(Of Object)(ReferenceEqualityComparer.Instance))
                _onChanged()
            Finally
                _notifying = False
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each notifier In _properties
                RemoveHandler notifier.PropertyChanged, AddressOf PropertyChanged
            Next
            For Each collection In _collections
                RemoveHandler collection.CollectionChanged, AddressOf CollectionChanged
            Next
            _properties.Clear()
            _collections.Clear()
        End Sub
    End Class
End Namespace
