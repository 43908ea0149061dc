Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows

Namespace ViewModels.Base
''' <summary>
''' Base class for all ViewModels in the application. Provides common functionality
''' for property change notification and basic validation support.
''' </summary>
''' <remarks>
''' Implements both <see cref="INotifyPropertyChanged"/> for data binding and 
''' <see cref="IDataErrorInfo"/> for WPF validation.
''' </remarks>
Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged, IDataErrorInfo

    ''' <summary>
    ''' Tracks event handlers registered through <see cref="ListenTo(Of TSource)"/>
    ''' for future cleanup (primarily used with WeakEventManager).
    ''' </summary>
    Private ReadOnly _eventHandlers As New List(Of EventHandler(Of EventArgs))()

    ''' <summary>
    ''' Registers a handler for a weak event from the specified source.
    ''' </summary>
    ''' <typeparam name="TSource">Type of the event source object.</typeparam>
    ''' <param name="source">The object that raises the event.</param>
    ''' <param name="eventName">Name of the event to listen to.</param>
    ''' <param name="handler">The event handler to invoke.</param>
    ''' <remarks>
    ''' Uses <see cref="WeakEventManager(Of TSource, TEventArgs)"/> to prevent memory leaks.
    ''' The handler reference is stored for potential future cleanup.
    ''' </remarks>
    Protected Sub ListenTo(Of TSource As Class)(
        source As TSource,
        eventName As String,
        handler As EventHandler(Of EventArgs))

        ' The list keeps a strong reference to each delegate, so its target lives as long as this
        ' view model. Entries are never removed in this class.
        _eventHandlers.Add(handler)
        WeakEventManager(Of TSource, EventArgs).AddHandler(source, eventName, handler)

    End Sub

    ''' <inheritdoc/>
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the <see cref="PropertyChanged"/> event for the specified property.
    ''' </summary>
    ''' <param name="propertyName">
    ''' Name of the changed property. Auto-populated by the compiler via 
    ''' <see cref="CallerMemberNameAttribute"/>.
    ''' </param>
    Protected Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        ' RaiseEvent does nothing when there are no subscribers. WPF treats a null or empty
        ' property name as "all properties changed".
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Sets a field value and raises <see cref="PropertyChanged"/> if the value changed.
    ''' </summary>
    ''' <typeparam name="T">Type of the property value.</typeparam>
    ''' <param name="field">Reference to the backing field.</param>
    ''' <param name="value">The new value to set.</param>
    ''' <param name="propertyName">
    ''' Name of the property. Auto-populated by the compiler via 
    ''' <see cref="CallerMemberNameAttribute"/>.
    ''' </param>
    ''' <returns>
    ''' <c>True</c> if the value changed and notification was raised; 
    ''' <c>False</c> if the new value equals the current value.
    ''' </returns>
    ''' <example>
    ''' <code>
    ''' Public Property Name As String
    '''     Get
    '''         Return _name
    '''     End Get
    '''     Set(value As String)
    '''         SetProperty(_name, value)
    '''     End Set
    ''' End Property
    ''' </code>
    ''' </example>
    Protected Function SetProperty(Of T)(
        ByRef field As T,
        value As T,
        <CallerMemberName> Optional propertyName As String = Nothing) As Boolean

        ' EqualityComparer(Of T).Default compares strings and nullable values by value, and other
        ' reference types by their Equals, which for most classes means the same instance. On an
        ' equal value nothing is raised and False is returned, and callers use that to skip
        ' follow-up work.
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return False

        ' The field is assigned before the event is raised, so handlers that read the property see
        ' the new value.
        field = value

        OnPropertyChanged(propertyName)

        Return True
    End Function

    ''' <summary>
    ''' Gets a general error message for the object. Not used by this framework;
    ''' returns <c>Nothing</c>.
    ''' </summary>
    ''' <returns><c>Nothing</c> (not implemented).</returns>
    Public ReadOnly Property [Error] As String _
        Implements IDataErrorInfo.Error
        Get
            ' Nothing means no object-level error.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Gets validation error message for the specified property.
    ''' </summary>
    ''' <param name="columnName">Name of the property to validate.</param>
    ''' <returns>
    ''' An error message if validation fails; <c>Nothing</c> if the property is valid.
    ''' </returns>
    ''' <remarks>
    ''' Calls <see cref="ValidateProperty(String)"/> to perform actual validation.
    ''' WPF uses this for data binding validation when <c>ValidatesOnDataErrors=True</c>.
    ''' </remarks>
    Public ReadOnly Property Item(columnName As String) As String _
        Implements IDataErrorInfo.Item
        Get
            ' WPF calls this once per bound property. All rules live in ValidateProperty.
            Return ValidateProperty(columnName)
        End Get
    End Property

    ''' <summary>
    ''' Validates a specific property and returns an error message if invalid.
    ''' Override this method to implement property-specific validation rules.
    ''' </summary>
    ''' <param name="propertyName">Name of the property to validate.</param>
    ''' <returns>
    ''' An error message string if validation fails; <c>Nothing</c> if valid.
    ''' </returns>
    ''' <remarks>
    ''' Default implementation returns <c>Nothing</c> (no validation).
    ''' Override for validation logic (e.g., required fields, range checks, etc.).
    ''' </remarks>
    Protected Overridable Function ValidateProperty(propertyName As String) As String
        ' Nothing means the property is valid.
        Return Nothing
    End Function

    ''' <summary>
    ''' Called when the view containing this ViewModel is navigated to.
    ''' Override to initialize data or respond to navigation with parameters.
    ''' </summary>
    ''' <param name="parameter">
    ''' Optional navigation parameter. Use this to:
    ''' <list type="bullet">
    '''     <item><description>Pre-select items (e.g., deep-linking to specific events)</description></item>
    '''     <item><description>Initialize views with context-specific data</description></item>
    '''     <item><description>Carry state between views</description></item>
    ''' </list>
    ''' </param>
    ''' <remarks>
    ''' Default implementation does nothing. Override to handle navigation events.
    ''' </remarks>
    ''' <example>
    ''' <code>
    ''' Public Overrides Sub OnNavigatedTo(parameter As Object)
    '''     If TypeOf parameter Is Guid Then
    '''         Dim id = CType(parameter, Guid)
    '''         ' Handle navigation with ID parameter
    '''     End If
    ''' End Sub
    ''' </code>
    ''' </example>
    Public Overridable Sub OnNavigatedTo(parameter As Object)
    End Sub

End Class
End Namespace
