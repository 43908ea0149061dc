' Models one task as a bindable object and keeps two derived values, CompletedSubTaskCount and
' SubTaskProgressPercent, in step with its subtasks. The constructor creates the SubTasks
' collection and hooks its CollectionChanged. After that, every add, remove, replace or reset
' rebuilds the set of per-subtask PropertyChanged handlers, and any IsCompleted change on a
' subtask raises change notices for both derived values. Replacing the whole SubTasks collection
' moves the CollectionChanged handler to the new collection before rebuilding. _observedSubTasks
' is the state these steps share: it records exactly which subtasks carry a handler, so they can
' be detached later.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models.Enums

Namespace Models

    Public Class TaskItem
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _title As String = String.Empty
        Private _description As String = String.Empty
        ''' <summary>
        ''' New tasks start in Backlog with priority None.
        ''' </summary>
        Private _status As TaskStatus = TaskStatus.Backlog
        Private _priority As TaskPriority = TaskPriority.None
        ''' <summary>
        ''' This is non-nullable, so a task with no phase set holds Guid.Empty rather than Nothing.
        ''' </summary>
        Private _phaseId As Guid
        Private _assigneeIds As List(Of Guid)
        Private _assetIds As List(Of Guid)
        Private _dependencyIds As List(Of Guid)
        Private _subTasks As ObservableCollection(Of SubTask)
        ''' <summary>
        ''' The reference is ReadOnly, but the contents change on every refresh. The set must mirror
        ''' the attached handlers, or a removed subtask would keep its handler and go on triggering
        ''' progress notices for this task.
        ''' </summary>
        Private ReadOnly _observedSubTasks As HashSet(Of SubTask) = New HashSet(Of SubTask)()
        Private _tags As List(Of String)
        Private _createdDate As Date = Date.Today
        Private _dueDate As Date?
        Private _startDate As Date?
        Private _estimatedHours As Double?
        Private _actualHours As Double?
        Private _completedDate As Date?
        ''' <summary>
        ''' There is no initializer, so Color is Nothing, not "", until it is assigned.
        ''' </summary>
        Private _color As String
        Private _department As String = String.Empty
        Private _isMilestone As Boolean

        Public Sub New()
            ' The collection is created here so the CollectionChanged handler can be attached on
            ' the next line. It starts empty, so no per-item subscriptions are needed yet.
            _subTasks = New ObservableCollection(Of SubTask)()
            AddHandler _subTasks.CollectionChanged, AddressOf SubTasksChanged
            _assigneeIds = New List(Of Guid)()
            _assetIds = New List(Of Guid)()
            _dependencyIds = New List(Of Guid)()
            _tags = New List(Of String)()
        End Sub

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                SetProperty(_id, Value, NameOf(Id))
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set
                SetProperty(_title, Value, NameOf(Title))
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

        Public Property Status As TaskStatus
            Get
                Return _status
            End Get
            Set
                SetProperty(_status, Value, NameOf(Status))
            End Set
        End Property

        Public Property Priority As TaskPriority
            Get
                Return _priority
            End Get
            Set
                SetProperty(_priority, Value, NameOf(Priority))
            End Set
        End Property

        Public Property PhaseId As Guid
            Get
                Return _phaseId
            End Get
            Set
                SetProperty(_phaseId, Value, NameOf(PhaseId))
            End Set
        End Property

        ''' <summary>
        ''' The id lists are plain List(Of Guid), so in-place edits raise no notice. Nothing checks
        ''' that the ids exist or are unique.
        ''' </summary>
        Public Property AssigneeIds As List(Of Guid)
            Get
                Return _assigneeIds
            End Get
            Set
                SetProperty(_assigneeIds, Value, NameOf(AssigneeIds))
            End Set
        End Property

        Public Property AssetIds As List(Of Guid)
            Get
                Return _assetIds
            End Get
            Set
                SetProperty(_assetIds, Value, NameOf(AssetIds))
            End Set
        End Property

        Public Property DependencyIds As List(Of Guid)
            Get
                Return _dependencyIds
            End Get
            Set
                SetProperty(_dependencyIds, Value, NameOf(DependencyIds))
            End Set
        End Property

        Public Property SubTasks As ObservableCollection(Of SubTask)
            Get
                Return _subTasks
            End Get
            Set
                ' All work is skipped when the same collection is assigned again, so handlers are
                ' not detached and reattached and no notices are raised for a non-change.
                If Not Object.ReferenceEquals(_subTasks, Value) Then
                    If (_subTasks IsNot Nothing) Then
                        ' The handler is detached from the old collection first, so later changes
                        ' to it no longer trigger refreshes for this task.
                        RemoveHandler _subTasks.CollectionChanged, AddressOf SubTasksChanged
                    End If

                    SetProperty(_subTasks, Value, NameOf(SubTasks))
                    ' The value is checked again after SetProperty because the new value may be
                    ' Nothing. In that case no collection handler is added, and both derived
                    ' values read as 0.
                    If (_subTasks IsNot Nothing) Then
                        AddHandler _subTasks.CollectionChanged, AddressOf SubTasksChanged
                    End If

                    ' Moves the per-item handlers from the old subtasks to the new ones and raises
                    ' the progress notices.
                    RefreshSubTaskSubscriptions()
                End If
            End Set
        End Property

        Private Sub SubTasksChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' The subscriptions are rebuilt from the current contents instead of reading
            ' e.NewItems and e.OldItems. This also covers Clear, whose Reset event carries no
            ' removed items.
            RefreshSubTaskSubscriptions()
        End Sub

        Private Sub RefreshSubTaskSubscriptions()
            ' Every recorded handler is detached before the set is cleared, so subtasks no longer
            ' in the collection stop reporting to this task.
            For Each observedItem In _observedSubTasks
                RemoveHandler observedItem.PropertyChanged, AddressOf SubTaskChanged
            Next

            _observedSubTasks.Clear()
            If (_subTasks IsNot Nothing) Then
                For Each item As SubTask In _subTasks
                    ' HashSet.Add returns False for an item already seen, so a subtask that
                    ' appears twice in the collection gets only one handler.
                    If _observedSubTasks.Add(item) Then
                        AddHandler item.PropertyChanged, AddressOf SubTaskChanged
                    End If
                Next
            End If

            ' The notices are raised on every refresh, even when the completion count has not
            ' changed.
            NotifySubTaskProgress()
        End Sub

        Private Sub SubTaskChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only IsCompleted affects the derived values, so changes to any other subtask
            ' property are ignored.
            If e.PropertyName = NameOf(SubTask.IsCompleted) Then
                NotifySubTaskProgress()
            End If
        End Sub

        Private Sub NotifySubTaskProgress()
            ' The two derived properties have no setters, so their change notices must be raised
            ' by hand here.
            OnPropertyChanged(NameOf(CompletedSubTaskCount))
            OnPropertyChanged(NameOf(SubTaskProgressPercent))
        End Sub

        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set
                SetProperty(_tags, Value, NameOf(Tags))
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

        Public Property DueDate As Date?
            Get
                Return _dueDate
            End Get
            Set
                SetProperty(_dueDate, Value, NameOf(DueDate))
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

        Public Property EstimatedHours As Double?
            Get
                Return _estimatedHours
            End Get
            Set
                SetProperty(_estimatedHours, Value, NameOf(EstimatedHours))
            End Set
        End Property

        Public Property ActualHours As Double?
            Get
                Return _actualHours
            End Get
            Set
                SetProperty(_actualHours, Value, NameOf(ActualHours))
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

        Public Property Color As String
            Get
                Return _color
            End Get
            Set
                SetProperty(_color, Value, NameOf(Color))
            End Set
        End Property

        Public Property Department As String
            Get
                Return _department
            End Get
            Set
                SetProperty(_department, Value, NameOf(Department))
            End Set
        End Property

        Public ReadOnly Property CompletedSubTaskCount As Integer
            Get
                ' A SubTasks collection set to Nothing counts as zero completed.
                If (_subTasks Is Nothing) Then
                    Return 0
                End If

                Dim completed = 0
                For Each item As SubTask In _subTasks
                    If item.IsCompleted Then completed += 1
                Next

                Return completed
            End Get
        End Property

        Public ReadOnly Property SubTaskProgressPercent As Double
            Get
                ' An empty or missing collection returns 0 instead of dividing zero by zero.
                If (_subTasks Is Nothing OrElse _subTasks.Count = 0) Then
                    Return 0
                End If

                ' The result is a percentage from 0 to 100. For example, 3 completed out of 4
                ' subtasks gives 3 / 4 * 100 = 75.
                Return CDbl(CompletedSubTaskCount) / CDbl(_subTasks.Count) * 100
            End Get
        End Property

        Public Property IsMilestone As Boolean
            Get
                Return _isMilestone
            End Get
            Set
                SetProperty(_isMilestone, Value, NameOf(IsMilestone))
            End Set
        End Property

    End Class

End Namespace
