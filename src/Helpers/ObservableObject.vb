' Base for bindable models: derived setters go through SetProperty, which stores a new value and
' raises PropertyChanged only when the value differs. Per-property validation messages reach
' bindings through IDataErrorInfo, which hands each request to an overridable hook.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Helpers
    ''' <summary>
    ''' Base class implementing INotifyPropertyChanged with SetProperty support.
    ''' </summary>
    Public MustInherit Class ObservableObject
        Implements INotifyPropertyChanged, IDataErrorInfo

        Public Event PropertyChanged As PropertyChangedEventHandler _
            Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' When this is called from a property setter without an argument, the compiler supplies
        ''' that property's name.
        ''' </summary>
        Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Protected Function SetProperty(Of T)(ByRef field As T, value As T,
                                              <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
            ' Uses the type's default equality, so assigning an equal value leaves the field
            ' untouched, raises nothing and returns False.
            If EqualityComparer(Of T).Default.Equals(field, value) Then
                Return False
            End If
            field = value
            OnPropertyChanged(propertyName)
            Return True
        End Function

        ' IDataErrorInfo
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.[Error]
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Binding asks this once per property name, and a Nothing result from ValidateProperty
        ''' means that property has no error.
        ''' </summary>
        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Return ValidateProperty(columnName)
            End Get
        End Property

        ''' <summary>
        ''' Override in derived classes to add per-property validation.
        ''' </summary>
        Protected Overridable Function ValidateProperty(propertyName As String) As String
            Return Nothing
        End Function
    End Class
End Namespace
