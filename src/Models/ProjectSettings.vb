' Holds per-project preferences as a bindable object: currency and date display, auto-save, Kanban
' layout and limits, departments, an accent color and tags. Most setters go through SetProperty.
' KanbanWipLimits is a plain Dictionary handled by hand, so it is never Nothing and raises a
' change notice on every assignment. Values are stored as given, and nothing here checks a format
' string, an interval or a column name.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class ProjectSettings
        Inherits ObservableObject

        Private _currencySymbol As String = "$"
        Private _currencyCode As String = "USD"
        ''' <summary>
        ''' This is a .NET custom date format string: two-digit month, two-digit day and four-digit
        ''' year, separated by slashes.
        ''' </summary>
        Private _dateFormat As String = "MM/dd/yyyy"
        ''' <summary>
        ''' This is the number of minutes between auto-saves. No lower bound is enforced, so 0 or a
        ''' negative value is stored as is.
        ''' </summary>
        Private _autoSaveIntervalMinutes As Integer = 5
        Private _isAutoSaveEnabled As Boolean = True
        ''' <summary>
        ''' Seeds six column names, and the order of this collection is the column order.
        ''' </summary>
        Private _kanbanColumnOrder As ObservableCollection(Of String) = New ObservableCollection(Of String)(New String() {"Backlog", "ToDo", "InProgress", "Review", "Done", "Blocked"})
        Private _departments As ObservableCollection(Of String) = New ObservableCollection(Of String)()
        ''' <summary>
        ''' The dictionary is keyed by column name, and a column with no key has no entry. Lookups
        ''' therefore need TryGetValue or ContainsKey rather than the indexer.
        ''' </summary>
        Private _kanbanWipLimits As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)()
        Private _accentColor As String = "#CBA6F7"
        Private _tags As ObservableCollection(Of String) = New ObservableCollection(Of String)()

        Public Property CurrencySymbol As String
            Get
                Return _currencySymbol
            End Get
            Set
                SetProperty(_currencySymbol, Value, NameOf(CurrencySymbol))
            End Set
        End Property

        Public Property CurrencyCode As String
            Get
                Return _currencyCode
            End Get
            Set
                SetProperty(_currencyCode, Value, NameOf(CurrencyCode))
            End Set
        End Property

        Public Property DateFormat As String
            Get
                Return _dateFormat
            End Get
            Set
                SetProperty(_dateFormat, Value, NameOf(DateFormat))
            End Set
        End Property

        Public Property AutoSaveIntervalMinutes As Integer
            Get
                Return _autoSaveIntervalMinutes
            End Get
            Set
                SetProperty(_autoSaveIntervalMinutes, Value, NameOf(AutoSaveIntervalMinutes))
            End Set
        End Property

        Public Property IsAutoSaveEnabled As Boolean
            Get
                Return _isAutoSaveEnabled
            End Get
            Set
                SetProperty(_isAutoSaveEnabled, Value, NameOf(IsAutoSaveEnabled))
            End Set
        End Property

        Public Property KanbanColumnOrder As ObservableCollection(Of String)
            Get
                Return _kanbanColumnOrder
            End Get
            Set
                SetProperty(_kanbanColumnOrder, Value, NameOf(KanbanColumnOrder))
            End Set
        End Property

        Public Property KanbanWipLimits As Dictionary(Of String, Integer)
            Get
                ' The getter replaces a Nothing field with an empty dictionary, so readers can
                ' index or add without a null check.
                If (_kanbanWipLimits Is Nothing) Then
                    _kanbanWipLimits = New Dictionary(Of String, Integer)()
                End If

                Return _kanbanWipLimits
            End Get
            Set
                ' This setter bypasses SetProperty. Nothing becomes a new empty dictionary, and
                ' OnPropertyChanged fires on every assignment, even when the same dictionary is
                ' passed back in. Edits made inside the dictionary raise nothing, because
                ' Dictionary has no change events.
                _kanbanWipLimits = If(Value, New Dictionary(Of String, Integer)())
                OnPropertyChanged(NameOf(KanbanWipLimits))
            End Set
        End Property

        Public Property Departments As ObservableCollection(Of String)
            Get
                Return _departments
            End Get
            Set
                SetProperty(_departments, Value, NameOf(Departments))
            End Set
        End Property

        Public Property AccentColor As String
            Get
                Return _accentColor
            End Get
            Set
                SetProperty(_accentColor, Value, NameOf(AccentColor))
            End Set
        End Property

        Public Property Tags As ObservableCollection(Of String)
            Get
                Return _tags
            End Get
            Set
                SetProperty(_tags, Value, NameOf(Tags))
            End Set
        End Property

    End Class

End Namespace
