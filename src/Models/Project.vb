' Is the root of one project's data: a bindable object that owns an observable collection for each
' kind of project item, plus one ProjectSettings instance. Adding or removing items raises
' CollectionChanged on that collection, while replacing a whole collection goes through the
' property setter and SetProperty. Other models refer to phases, tasks and people by Guid, and the
' objects those ids name are kept in the collections here. Settings is the only property that
' guards against Nothing, on both read and write.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models.Enums

Namespace Models

    Public Class Project
        Inherits ObservableObject

        ''' <summary>
        ''' A fresh Guid is made for each project.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        Private _name As String = String.Empty
        ''' <summary>
        ''' New projects use the GeneralCreative template until another is chosen.
        ''' </summary>
        Private _template As ProjectTemplate = ProjectTemplate.GeneralCreative
        Private _description As String = String.Empty
        ''' <summary>
        ''' StartDate and EndDate are non-nullable and have no initializer, so both are
        ''' Date.MinValue until assigned, and nothing checks their order.
        ''' </summary>
        Private _startDate As Date
        Private _endDate As Date
        ''' <summary>
        ''' Both dates start at Date.Today, and nothing in this class updates ModifiedDate when
        ''' other properties change.
        ''' </summary>
        Private _createdDate As Date = Date.Today
        Private _modifiedDate As Date = Date.Today
        ''' <summary>
        ''' Every collection starts empty rather than Nothing, so callers can add items at once
        ''' without creating it first.
        ''' </summary>
        Private _phases As ObservableCollection(Of Phase) = New ObservableCollection(Of Phase)()
        Private _tasks As ObservableCollection(Of TaskItem) = New ObservableCollection(Of TaskItem)()
        Private _people As ObservableCollection(Of Person) = New ObservableCollection(Of Person)()
        Private _assets As ObservableCollection(Of Asset) = New ObservableCollection(Of Asset)()
        Private _budgetCategories As ObservableCollection(Of BudgetCategory) = New ObservableCollection(Of BudgetCategory)()
        Private _milestones As ObservableCollection(Of Milestone) = New ObservableCollection(Of Milestone)()
        Private _tags As ObservableCollection(Of String) = New ObservableCollection(Of String)()
        Private _notes As ObservableCollection(Of Note) = New ObservableCollection(Of Note)()
        Private _settings As ProjectSettings = New ProjectSettings()

        ''' <summary>
        ''' This is a parameterless constructor; all initial state comes from the field initializers
        ''' above.
        ''' </summary>
        Public Sub New()
        End Sub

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

        Public Property Template As ProjectTemplate
            Get
                Return _template
            End Get
            Set
                SetProperty(_template, Value, NameOf(Template))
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

        Public Property StartDate As Date
            Get
                Return _startDate
            End Get
            Set
                SetProperty(_startDate, Value, NameOf(StartDate))
            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return _endDate
            End Get
            Set
                SetProperty(_endDate, Value, NameOf(EndDate))
            End Set
        End Property

        Public Property CreatedDate As Date
            Get
                Return _createdDate
            End Get
            Set
                SetProperty(_createdDate, Value, NameOf(CreatedDate))
            End Set
        End Property

        Public Property ModifiedDate As Date
            Get
                Return _modifiedDate
            End Get
            Set
                SetProperty(_modifiedDate, Value, NameOf(ModifiedDate))
            End Set
        End Property

        ''' <summary>
        ''' Replacing a collection notifies through SetProperty. Handlers that others attached to
        ''' the old collection's CollectionChanged stay on that old instance.
        ''' </summary>
        Public Property Phases As ObservableCollection(Of Phase)
            Get
                Return _phases
            End Get
            Set
                SetProperty(_phases, Value, NameOf(Phases))
            End Set
        End Property

        Public Property Tasks As ObservableCollection(Of TaskItem)
            Get
                Return _tasks
            End Get
            Set
                SetProperty(_tasks, Value, NameOf(Tasks))
            End Set
        End Property

        Public Property People As ObservableCollection(Of Person)
            Get
                Return _people
            End Get
            Set
                SetProperty(_people, Value, NameOf(People))
            End Set
        End Property

        Public Property Assets As ObservableCollection(Of Asset)
            Get
                Return _assets
            End Get
            Set
                SetProperty(_assets, Value, NameOf(Assets))
            End Set
        End Property

        Public Property BudgetCategories As ObservableCollection(Of BudgetCategory)
            Get
                Return _budgetCategories
            End Get
            Set
                SetProperty(_budgetCategories, Value, NameOf(BudgetCategories))
            End Set
        End Property

        Public Property Milestones As ObservableCollection(Of Milestone)
            Get
                Return _milestones
            End Get
            Set
                SetProperty(_milestones, Value, NameOf(Milestones))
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

        Public Property Notes As ObservableCollection(Of Note)
            Get
                Return _notes
            End Get
            Set
                SetProperty(_notes, Value, NameOf(Notes))
            End Set
        End Property

        Public Property Settings As ProjectSettings
            Get
                ' The getter recreates the settings if the field is Nothing, so readers never get
                ' Nothing back, whatever route cleared the field.
                If (_settings Is Nothing) Then
                    _settings = New ProjectSettings()
                End If

                Return _settings
            End Get
            Set
                ' If() turns Nothing into a fresh ProjectSettings before storing it. Assigning
                ' Nothing therefore resets the project to default settings rather than clearing
                ' them.
                SetProperty(_settings, If(Value, New ProjectSettings()), NameOf(Settings))
            End Set
        End Property

    End Class

End Namespace
