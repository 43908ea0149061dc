Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.Helpers

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the Kanban board. Manages columns per status,
    ''' drag-and-drop transitions, filtering, and WIP limits.
    ''' </summary>
    Public Class KanbanBoardViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As IProjectService
        Private ReadOnly _dialogService As IDialogService

        ''' <summary>Order of the columns on the board where the project's settings give none.</summary>
        Private ReadOnly _columnOrder As TaskStatus() = {
            TaskStatus.Backlog, TaskStatus.ToDo, TaskStatus.InProgress,
            TaskStatus.Review, TaskStatus.Done, TaskStatus.Blocked
        }

#Region "Constructor"

        Public Sub New(projectService As IProjectService, dialogService As IDialogService)
            _projectService = projectService
            _dialogService = dialogService
            _columns = New ObservableCollection(Of KanbanColumnViewModel)()
            ' This also runs ApplyFilters, so a board created before a project loads starts with
            ' six empty columns.
            BuildColumns()
        End Sub

#End Region

#Region "Properties"

        Private _columns As ObservableCollection(Of KanbanColumnViewModel)
        ''' <summary>Columns displayed on the board, one per status.</summary>
        Public Property Columns As ObservableCollection(Of KanbanColumnViewModel)
            Get
                Return _columns
            End Get
            Set(value As ObservableCollection(Of KanbanColumnViewModel))
                SetProperty(_columns, value)
            End Set
        End Property

#End Region

#Region "Filter Properties"

        Private _searchText As String = String.Empty
        ''' <summary>Free-text search filter applied to task title and description.</summary>
        Public Property SearchText As String
            Get
                Return _searchText
            End Get
            Set(value As String)
                If SetProperty(_searchText, value) Then ApplyFilters()
            End Set
        End Property

        Private _filterPhase As Guid? = Nothing
        ''' <summary>When set, only tasks from this phase are shown.</summary>
        Public Property FilterPhase As Guid?
            Get
                Return _filterPhase
            End Get
            Set(value As Guid?)
                If SetProperty(_filterPhase, value) Then ApplyFilters()
            End Set
        End Property

        Private _filterDepartment As String = Nothing
        ''' <summary>When set, only tasks in this department are shown.</summary>
        Public Property FilterDepartment As String
            Get
                Return _filterDepartment
            End Get
            Set(value As String)
                If SetProperty(_filterDepartment, value) Then ApplyFilters()
            End Set
        End Property

        Private _filterAssignee As Guid? = Nothing
        ''' <summary>When set, only tasks assigned to this person are shown.</summary>
        Public Property FilterAssignee As Guid?
            Get
                Return _filterAssignee
            End Get
            Set(value As Guid?)
                If SetProperty(_filterAssignee, value) Then ApplyFilters()
            End Set
        End Property

        ''' <summary>Available phases for the filter dropdown.</summary>
        Public ReadOnly Property AvailablePhases As ObservableCollection(Of Phase)
            Get
                ' Returns the project's live collection. With no project loaded, each read returns
                ' a fresh empty collection, so anything added to it is lost.
                If _projectService.IsProjectLoaded Then Return _projectService.CurrentProject.Phases
                Return New ObservableCollection(Of Phase)()
            End Get
        End Property

        ''' <summary>Available departments for the filter dropdown.</summary>
        Public ReadOnly Property AvailableDepartments As ObservableCollection(Of String)
            Get
                If _projectService.IsProjectLoaded Then Return _projectService.CurrentProject.Settings.Departments
                Return New ObservableCollection(Of String)()
            End Get
        End Property

        ''' <summary>Available people for the assignee filter dropdown.</summary>
        Public ReadOnly Property AvailablePeople As ObservableCollection(Of Person)
            Get
                If _projectService.IsProjectLoaded Then Return _projectService.CurrentProject.People
                Return New ObservableCollection(Of Person)()
            End Get
        End Property

#End Region

#Region "Commands"

        Private _moveTaskCommand As RelayCommand
        ''' <summary>Command fired when a task is dropped into a different column. Parameter is a MoveTaskArgs.</summary>
        Public ReadOnly Property MoveTaskCommand As RelayCommand
            Get
                If _moveTaskCommand Is Nothing Then
                    _moveTaskCommand = New RelayCommand(Sub(param)
                                                            ' Parameters of any other type are ignored without
                                                            ' feedback.
                                                            If TypeOf param Is MoveTaskArgs Then
                                                                Dim args = DirectCast(param, MoveTaskArgs)
                                                                OnMoveTask(args.Task, args.TargetStatus)
                                                            End If
                                                        End Sub, Nothing)
                End If
                Return _moveTaskCommand
            End Get
        End Property

        Private _addTaskCommand As RelayCommand
        ''' <summary>Command to open the task editor and add a new task.</summary>
        Public ReadOnly Property AddTaskCommand As RelayCommand
            Get
                If _addTaskCommand Is Nothing Then
                    _addTaskCommand = New RelayCommand(AddressOf OnAddTask, Nothing)
                End If
                Return _addTaskCommand
            End Get
        End Property

        Private _editTaskCommand As RelayCommand
        ''' <summary>Command to open the task editor for an existing task.</summary>
        Public ReadOnly Property EditTaskCommand As RelayCommand
            Get
                If _editTaskCommand Is Nothing Then
                    _editTaskCommand = New RelayCommand(Sub(param)
                                                            If TypeOf param Is TaskItem Then
                                                                OnEditTask(DirectCast(param, TaskItem))
                                                            End If
                                                        End Sub, Nothing)
                End If
                Return _editTaskCommand
            End Get
        End Property

        Private _clearFiltersCommand As RelayCommand
        ''' <summary>Command to reset all filter controls.</summary>
        Public ReadOnly Property ClearFiltersCommand As RelayCommand
            Get
                If _clearFiltersCommand Is Nothing Then
                    _clearFiltersCommand = New RelayCommand(Sub(param) OnClearFilters(), Nothing)
                End If
                Return _clearFiltersCommand
            End Get
        End Property

#End Region

#Region "Column Construction"

        ''' <summary>Builds column view models for each status, applying WIP limits from project settings.</summary>
        Private Sub BuildColumns()
            _columns.Clear()
            Dim wipLimits As Dictionary(Of String, Integer) = Nothing
            ' Limits are read only here, from the constructor. RefreshBoard re-filters tasks but
            ' keeps these limits. With no project loaded, every column keeps WipLimit 0.
            If _projectService.IsProjectLoaded Then wipLimits = _projectService.CurrentProject.Settings.KanbanWipLimits

            ' The order saved in Project Settings comes first; statuses it lacks follow in the fixed
            ' order, so no task loses its column.
            Dim order As New List(Of TaskStatus)()
            If _projectService.IsProjectLoaded AndAlso _projectService.CurrentProject.Settings.KanbanColumnOrder IsNot Nothing Then
                For Each statusName In _projectService.CurrentProject.Settings.KanbanColumnOrder
                    Dim parsed As TaskStatus
                    If [Enum].TryParse(statusName, parsed) AndAlso Not order.Contains(parsed) Then order.Add(parsed)
                Next
            End If
            order.AddRange(_columnOrder.Except(order))

            For Each status In order
                Dim col As New KanbanColumnViewModel(status, status.ToString())
                ' Apply WIP limit from settings
                If wipLimits IsNot Nothing Then
                    ' Keys are the enum names, such as "InProgress". A status without an entry
                    ' keeps 0, meaning no limit.
                    Dim key = status.ToString()
                    If wipLimits.ContainsKey(key) Then col.WipLimit = wipLimits(key)
                End If
                _columns.Add(col)
            Next

            ApplyFilters()
        End Sub

        ''' <summary>Applies search and dropdown filters, then redistributes tasks into columns.</summary>
        Private Sub ApplyFilters()
            If Not _projectService.IsProjectLoaded Then
                ' Clear all columns when no project is loaded
                For Each col In _columns
                    ' A new collection is assigned rather than calling Clear, so the Tasks setter
                    ' raises TaskCount, TotalEstimatedHours, WipLimitLabel and IsOverWipLimit.
                    col.Tasks = New ObservableCollection(Of TaskItem)()
                Next
                Return
            End If

            ' Start with all tasks
            Dim filtered As IEnumerable(Of TaskItem) = _projectService.CurrentProject.Tasks.AsEnumerable()

            ' Text search
            If Not String.IsNullOrWhiteSpace(SearchText) Then
                Dim term = SearchText.ToLower()
                ' Both sides are lowered with the current culture, so the match is
                ' case-insensitive. A Description of Nothing just fails that half of the test.
                filtered = filtered.Where(Function(t) t.Title.ToLower().Contains(term) OrElse
                                                      (t.Description IsNot Nothing AndAlso t.Description.ToLower().Contains(term)))
            End If

            ' Phase filter
            If FilterPhase.HasValue Then
                ' The lambda reads FilterPhase when it is enumerated, not when it is built. This
                ' holds only because the query is materialized before this method returns. The
                ' same applies to FilterDepartment and FilterAssignee.
                filtered = filtered.Where(Function(t) t.PhaseId = FilterPhase.Value)
            End If

            ' Department filter
            If Not String.IsNullOrEmpty(FilterDepartment) Then
                ' A task whose Department is Nothing never matches a non-empty filter.
                filtered = filtered.Where(Function(t) String.Equals(t.Department, FilterDepartment, StringComparison.OrdinalIgnoreCase))
            End If

            ' Assignee filter
            If FilterAssignee.HasValue Then
                ' A task with several assignees is shown when any of them is the filtered person.
                filtered = filtered.Where(Function(t) t.AssigneeIds.Contains(FilterAssignee.Value))
            End If

            ' The query is materialized once, so the filter chain runs a single time, including
            ' every ToLower call. Each column below then scans this list instead of re-running the
            ' query.
            Dim filteredList = filtered.ToList()

            ' Distribute into columns
            For Each col In _columns
                ' Each refresh hands the column a new collection, so anything holding the previous
                ' Tasks instance keeps a stale list.
                col.Tasks = New ObservableCollection(Of TaskItem)(filteredList.Where(Function(t) t.Status = col.Status))
            Next
        End Sub

#End Region

#Region "Command Handlers"

        ''' <summary>
        ''' WIP limits are not checked here. A drop into a full column still goes through and is
        ''' only flagged by IsOverWipLimit. A move to the task's current status still runs the
        ''' transition and marks the project dirty.
        ''' </summary>
        Private Sub OnMoveTask(task As TaskItem, targetStatus As TaskStatus)
            If task Is Nothing Then Return

            ' Apply the status change through the transition helper
            TaskStatusTransition.Apply(task, targetStatus)

            _projectService.MarkDirty()
            ApplyFilters()
        End Sub

        Private Sub OnAddTask(param As Object)
            If Not _projectService.IsProjectLoaded Then Return

            Dim targetStatus = TaskStatus.Backlog
            ' Any parameter that is not a TaskStatus, including Nothing, leaves the new task in
            ' Backlog.
            If TypeOf param Is TaskStatus Then targetStatus = CType(param, TaskStatus)

            Dim newTask As New TaskItem() With {
                .Title = "New Task",
                .Status = targetStatus,
                .Priority = TaskPriority.None
            }

            ' The new task joins the project only when the editor returns True. On cancel it is
            ' discarded and nothing is marked dirty.
            If _dialogService.ShowTaskEditor(newTask) Then
                _projectService.CurrentProject.Tasks.Add(newTask)
                _projectService.MarkDirty()
                ApplyFilters()
            End If
        End Sub

        Private Sub OnEditTask(task As TaskItem)
            If _dialogService.ShowTaskEditor(task) Then
                _projectService.MarkDirty()
                ApplyFilters()
            End If
        End Sub

        ''' <summary>
        ''' Writes the backing fields and raises PropertyChanged by hand so that ApplyFilters runs
        ''' once at the end. Going through the four setters would rebuild every column up to four
        ''' times.
        ''' </summary>
        Private Sub OnClearFilters()
            _searchText = String.Empty
            OnPropertyChanged(NameOf(SearchText))
            _filterPhase = Nothing
            OnPropertyChanged(NameOf(FilterPhase))
            _filterDepartment = Nothing
            OnPropertyChanged(NameOf(FilterDepartment))
            _filterAssignee = Nothing
            OnPropertyChanged(NameOf(FilterAssignee))
            ApplyFilters()
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>Refreshes the board after external changes (e.g. from ProjectService events).</summary>
        Public Sub RefreshBoard()
            ApplyFilters()
        End Sub

#End Region

    End Class

#Region "Helper Classes"

    ''' <summary>Arguments passed when a task is moved via drag-and-drop.</summary>
    Public Class MoveTaskArgs
        Public Property Task As TaskItem
        Public Property TargetStatus As TaskStatus

        Public Sub New(task As TaskItem, targetStatus As TaskStatus)
            Me.Task = task
            Me.TargetStatus = targetStatus
        End Sub
    End Class

    ''' <summary>ViewModel for a single Kanban column representing a task status.</summary>
    Public Class KanbanColumnViewModel
        Inherits ViewModelBase

        Public Sub New(status As TaskStatus, columnName As String)
            _status = status
            _columnName = columnName
            _tasks = New ObservableCollection(Of TaskItem)()
            _wipLimit = 0
        End Sub

        Private _columnName As String
        ''' <summary>Display name, typically the status name.</summary>
        Public Property ColumnName As String
            Get
                Return _columnName
            End Get
            Set(value As String)
                SetProperty(_columnName, value)
            End Set
        End Property

        Private _status As TaskStatus
        ''' <summary>The TaskStatus this column represents.</summary>
        Public ReadOnly Property Status As TaskStatus
            Get
                Return _status
            End Get
        End Property

        Private _tasks As ObservableCollection(Of TaskItem)
        ''' <summary>Tasks displayed in this column.</summary>
        Public Property Tasks As ObservableCollection(Of TaskItem)
            Get
                Return _tasks
            End Get
            Set(value As ObservableCollection(Of TaskItem))
                ' The dependent values are raised even when the same instance is assigned again,
                ' so re-assigning forces a recount.
                SetProperty(_tasks, value)
                OnPropertyChanged(NameOf(TaskCount))
                OnPropertyChanged(NameOf(TotalEstimatedHours))
                OnPropertyChanged(NameOf(WipLimitLabel))
                OnPropertyChanged(NameOf(IsOverWipLimit))
            End Set
        End Property

        Private _wipLimit As Integer
        ''' <summary>Work-in-progress limit. 0 means no limit.</summary>
        Public Property WipLimit As Integer
            Get
                Return _wipLimit
            End Get
            Set(value As Integer)
                If SetProperty(_wipLimit, value) Then
                    OnPropertyChanged(NameOf(WipLimitLabel))
                    OnPropertyChanged(NameOf(IsOverWipLimit))
                End If
            End Set
        End Property

        Private _isDropTarget As Boolean
        ''' <summary>True while a drag-over is hovering above this column.</summary>
        Public Property IsDropTarget As Boolean
            Get
                Return _isDropTarget
            End Get
            Set(value As Boolean)
                SetProperty(_isDropTarget, value)
            End Set
        End Property

        ''' <summary>Number of tasks in this column.</summary>
        Public ReadOnly Property TaskCount As Integer
            Get
                ' Guards against Tasks being set to Nothing, which the setter allows.
                Return If(_tasks Is Nothing, 0, _tasks.Count)
            End Get
        End Property

        ''' <summary>Sum of estimated hours for all tasks in this column.</summary>
        Public ReadOnly Property TotalEstimatedHours As Double
            Get
                If _tasks Is Nothing Then Return 0.0
                Dim total As Double = 0.0
                For Each t In _tasks
                    ' Tasks without an estimate count as zero, so estimates of 4, none and 2.5
                    ' total 6.5.
                    If t.EstimatedHours.HasValue Then total += t.EstimatedHours.Value
                Next
                Return total
            End Get
        End Property

        ''' <summary>Count label for the column header (e.g. "3 / 5" with a WIP limit, "3" without).</summary>
        Public ReadOnly Property WipLimitLabel As String
            Get
                ' With 3 tasks and a limit of 5 this gives "3 / 5"; with a limit of 0 it gives
                ' "3".
                If _wipLimit > 0 Then
                    Return $"{TaskCount} / {_wipLimit}"
                End If
                Return $"{TaskCount}"
            End Get
        End Property

        ''' <summary>True when task count exceeds WIP limit.</summary>
        Public ReadOnly Property IsOverWipLimit As Boolean
            Get
                ' The test is strictly greater: 5 tasks against a limit of 5 is not over, but 6
                ' is.
                Return _wipLimit > 0 AndAlso TaskCount > _wipLimit
            End Get
        End Property

        ''' <summary>Recalculate derived metrics after the task collection changes.</summary>
        Public Sub RefreshMetrics()
            OnPropertyChanged(NameOf(TaskCount))
            OnPropertyChanged(NameOf(TotalEstimatedHours))
            OnPropertyChanged(NameOf(WipLimitLabel))
            OnPropertyChanged(NameOf(IsOverWipLimit))
        End Sub

    End Class

#End Region

End Namespace
