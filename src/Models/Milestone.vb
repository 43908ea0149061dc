' Stores one milestone as a bindable object whose setters all go through SetProperty with the
' property's NameOf name. Completion is kept in two separate fields, a flag and an optional date.
' Links to a phase and to tasks are held only as Guids, so turning them into objects falls to code
' that holds the phase and task collections.
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class Milestone
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _name As String = String.Empty
        ''' <summary>
        ''' There is no initializer, so TargetDate is Date.MinValue until it is set.
        ''' </summary>
        Private _targetDate As Date
        ''' <summary>
        ''' IsCompleted and CompletedDate are set independently, and nothing in this class updates
        ''' one when the other changes.
        ''' </summary>
        Private _completedDate As Date?
        Private _isCompleted As Boolean
        ''' <summary>
        ''' This is nullable, so a milestone can belong to no phase.
        ''' </summary>
        Private _phaseId As Guid?
        Private _description As String = String.Empty
        ''' <summary>
        ''' This default color string is kept until another is assigned.
        ''' </summary>
        Private _color As String = "#94E2D5"
        Private _linkedTaskIds As List(Of Guid) = New List(Of Guid)()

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

        Public Property TargetDate As Date
            Get
                Return _targetDate
            End Get
            Set
                SetProperty(_targetDate, Value, NameOf(TargetDate))
            End Set
        End Property

        Public Property CompletedDate As Date?
            Get
                Return _completedDate
            End Get
            Set
                SetProperty(_completedDate, Value, NameOf(CompletedDate))
            End Set
        End Property

        Public Property IsCompleted As Boolean
            Get
                Return _isCompleted
            End Get
            Set
                SetProperty(_isCompleted, Value, NameOf(IsCompleted))
            End Set
        End Property

        Public Property PhaseId As Guid?
            Get
                Return _phaseId
            End Get
            Set
                SetProperty(_phaseId, Value, NameOf(PhaseId))
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set
                SetProperty(_description, Value, NameOf(Description))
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

        ''' <summary>
        ''' This is a plain List, so adding or removing ids in place does not pass through this
        ''' setter. Only replacing the whole list reaches SetProperty.
        ''' </summary>
        Public Property LinkedTaskIds As List(Of Guid)
            Get
                Return _linkedTaskIds
            End Get
            Set
                SetProperty(_linkedTaskIds, Value, NameOf(LinkedTaskIds))
            End Set
        End Property

    End Class

End Namespace
