' Defines a project phase as a bindable object whose setters route through SetProperty with NameOf
' names. SortOrder is a plain integer with no uniqueness check, and the date range is optional at
' both ends.
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class Phase
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _name As String = String.Empty
        ''' <summary>
        ''' This defaults to 0, so several new phases tie until each one gets its own SortOrder.
        ''' </summary>
        Private _sortOrder As Integer
        ''' <summary>
        ''' This default color string is kept until another is assigned.
        ''' </summary>
        Private _color As String = "#CBA6F7"
        ''' <summary>
        ''' This is nullable, so a phase can exist without dates, and nothing checks StartDate
        ''' against EndDate.
        ''' </summary>
        Private _startDate As Date?
        Private _endDate As Date?

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                SetProperty(_id, Value, NameOf(Id))
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set
                SetProperty(_name, Value, NameOf(Name))
            End Set
        End Property

        Public Property SortOrder As Integer
            Get
                Return _sortOrder
            End Get
            Set
                SetProperty(_sortOrder, Value, NameOf(SortOrder))
            End Set
        End Property

        Public Property Color As String
            Get
                Return _color
            End Get
            Set
                SetProperty(_color, Value, NameOf(Color))
            End Set
        End Property

        Public Property StartDate As Date?
            Get
                Return _startDate
            End Get
            Set
                SetProperty(_startDate, Value, NameOf(StartDate))
            End Set
        End Property

        Public Property EndDate As Date?
            Get
                Return _endDate
            End Get
            Set
                SetProperty(_endDate, Value, NameOf(EndDate))
            End Set
        End Property

    End Class

End Namespace
