' Presents the loaded project's tasks as a filtered, sorted list that a task-list view binds to,
' and handles adding, editing, deleting and bulk status changes on them. RefreshTasks takes the
' project's task collection into _allTasks, and ApplyFilters chains every active filter and the
' sort key over it into a fresh FilteredTasks collection. Each filter and sort setter, and every
' command handler that changes tasks, ends by calling one of these two methods. Changes are
' written straight into the project's collection or into the task objects, then reported through
' MarkDirty. Dialogs for editing and confirming go through the injected dialog service.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Helpers

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the Task List Management
    ''' </summary>
    Public Class TaskListViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Both services are needed from construction on, since the constructor's RefreshTasks
        ''' already asks the project service whether a project is loaded.
        ''' </summary>
        Private ReadOnly _projectService As IProjectService
        Private ReadOnly _dialogService As IDialogService

        ''' <summary>
        ''' The reference never changes, but its contents can; OnBulkChangeStatus uses this
        ''' multi-selection in preference to SelectedTask whenever it holds at least one task.
        ''' </summary>
        Public ReadOnly Property SelectedTasks As New ObservableCollection(Of TaskItem)

        ''' <summary>
        ''' Holds the project's own Tasks collection by reference when a project is loaded, so
        ''' additions and removals made through CurrentProject.Tasks are seen here without copying.
        ''' </summary>
        Private _allTasks As ObservableCollection(Of TaskItem)
        ''' <summary>
        ''' ApplyFilters replaces this with a new collection on every run rather than editing it in
        ''' place.
        ''' </summary>
        Private _filteredTasks As ObservableCollection(Of TaskItem)
        Private _selectedTask As TaskItem
        Private _searchText As String = String.Empty
        ''' <summary>
        ''' A Nothing or empty value in any of these filter fields means that filter is skipped; all
        ''' active filters must match together.
        ''' </summary>
        Private _filterStatus As TaskStatus? = Nothing
        Private _filterPriority As TaskPriority? = Nothing
        Private _filterPhase As Guid? = Nothing
        Private _filterDepartment As String = Nothing
        Private _filterAssignee As Guid? = Nothing
        Private _filterTag As String = Nothing
        ''' <summary>
        ''' Must match one of the Case labels in ApplyFilters; any other text falls back to sorting
        ''' by title.
        ''' </summary>
        Private _sortBy As String = "Title"
        Private _groupBy As String = "None"

        ''' <summary>
        ''' Services are stored before RefreshTasks runs, because RefreshTasks and ApplyFilters read
        ''' them.
        ''' </summary>
        Public Sub New(
            projectService As IProjectService,
            dialogService As IDialogService)

            _projectService = projectService
            _dialogService = dialogService

            ' Initialize collections
            _filteredTasks = New ObservableCollection(Of TaskItem)()

            ' Load tasks
            RefreshTasks()
        End Sub

#Region "Properties"

        Public ReadOnly Property AllTasks As ObservableCollection(Of TaskItem)
            Get
                Return _allTasks
            End Get
        End Property

        ''' <summary>
        ''' Assigning through this property rather than the field lets SetProperty raise the change,
        ''' so bound lists pick up each newly built collection.
        ''' </summary>
        Public Property FilteredTasks As ObservableCollection(Of TaskItem)
            Get
                Return _filteredTasks
            End Get
            Set(value As ObservableCollection(Of TaskItem))
                SetProperty(_filteredTasks, value)
            End Set
        End Property

        Public Property SelectedTask As TaskItem
            Get
                Return _selectedTask
            End Get
            Set(value As TaskItem)
                SetProperty(_selectedTask, value)
            End Set
        End Property

        Public Property SearchText As String
            Get
                Return _searchText
            End Get
            Set(value As String)
                ' Filtering reruns only when SetProperty reports that the value actually changed,
                ' so setting the same search text twice does not rebuild the list.
                If SetProperty(_searchText, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterStatus As TaskStatus?
            Get
                Return _filterStatus
            End Get
            Set(value As TaskStatus?)
                If SetProperty(_filterStatus, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterPriority As TaskPriority?
            Get
                Return _filterPriority
            End Get
            Set(value As TaskPriority?)
                If SetProperty(_filterPriority, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterPhase As Guid?
            Get
                Return _filterPhase
            End Get
            Set(value As Guid?)
                If SetProperty(_filterPhase, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterDepartment As String
            Get
                Return _filterDepartment
            End Get
            Set(value As String)
                If SetProperty(_filterDepartment, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterAssignee As Guid?
            Get
                Return _filterAssignee
            End Get
            Set(value As Guid?)
                If SetProperty(_filterAssignee, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property FilterTag As String
            Get
                Return _filterTag
            End Get
            Set(value As String)
                If SetProperty(_filterTag, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property SortBy As String
            Get
                Return _sortBy
            End Get
            Set(value As String)
                ' A new sort key rebuilds FilteredTasks straight away, because sorting is done
                ' inside ApplyFilters.
                If SetProperty(_sortBy, value) Then
                    ApplyFilters()
                End If
            End Set
        End Property

        Public Property GroupBy As String
            Get
                Return _groupBy
            End Get
            Set(value As String)
                ' Only a change notice is raised here; ApplyFilters never reads GroupBy, so the
                ' list is not rebuilt.
                SetProperty(_groupBy, value)
            End Set
        End Property

        ' Available options for filters
        Public ReadOnly Property AvailablePhases As ObservableCollection(Of Phase)
            Get
                ' With no project loaded, each read returns a new empty collection instead of
                ' Nothing, so bindings always get a list.
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.Phases
                End If
                Return New ObservableCollection(Of Phase)()
            End Get
        End Property

        Public ReadOnly Property AvailableDepartments As ObservableCollection(Of String)
            Get
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.Settings.Departments
                End If
                Return New ObservableCollection(Of String)()
            End Get
        End Property

        Public ReadOnly Property AvailablePeople As ObservableCollection(Of Person)
            Get
                If _projectService.IsProjectLoaded Then
                    Return _projectService.CurrentProject.People
                End If
                Return New ObservableCollection(Of Person)()
            End Get
        End Property

#End Region

#Region "Commands"

        Private _addTaskCommand As RelayCommand
        Private _editTaskCommand As RelayCommand
        Private _deleteTaskCommand As RelayCommand
        Private _clearFiltersCommand As RelayCommand
        Private _bulkChangeStatusCommand As RelayCommand

        Public ReadOnly Property AddTaskCommand As RelayCommand
            Get
                ' Each command is created on first access and cached, so every later read returns
                ' the same instance.
                If _addTaskCommand Is Nothing Then
                    _addTaskCommand = New RelayCommand(Sub(param) OnAddTask(), Nothing)
                End If
                Return _addTaskCommand
            End Get
        End Property

        Public ReadOnly Property EditTaskCommand As RelayCommand
            Get
                If _editTaskCommand Is Nothing Then
                    ' Edit and delete can only run while a task is selected; the handlers check
                    ' this again before acting.
                    _editTaskCommand = New RelayCommand(Sub(param) OnEditTask(), Function(param) SelectedTask IsNot Nothing)
                End If
                Return _editTaskCommand
            End Get
        End Property

        Public ReadOnly Property DeleteTaskCommand As RelayCommand
            Get
                If _deleteTaskCommand Is Nothing Then
                    _deleteTaskCommand = New RelayCommand(Sub(param) OnDeleteTask(), Function(param) SelectedTask IsNot Nothing)
                End If
                Return _deleteTaskCommand
            End Get
        End Property

        Public ReadOnly Property ClearFiltersCommand As RelayCommand
            Get
                If _clearFiltersCommand Is Nothing Then
                    _clearFiltersCommand = New RelayCommand(Sub(param) OnClearFilters(), Nothing)
                End If
                Return _clearFiltersCommand
            End Get
        End Property

        Public ReadOnly Property BulkChangeStatusCommand As RelayCommand
            Get
                If _bulkChangeStatusCommand Is Nothing Then
                    _bulkChangeStatusCommand = New RelayCommand(
                        Sub(param)
                            ' Only a boxed TaskStatus passed as the command parameter starts a
                            ' change; any other parameter, including Nothing, does nothing.
                            If param IsNot Nothing AndAlso TypeOf param Is TaskStatus Then
                                OnBulkChangeStatus(CType(param, TaskStatus))
                            End If
                        End Sub, Nothing)
                End If
                Return _bulkChangeStatusCommand
            End Get
        End Property

#End Region

#Region "Command Handlers"

        ''' <summary>
        ''' Without a loaded project there is nowhere to add the task, so nothing happens.
        ''' </summary>
        Private Sub OnAddTask()
            If Not _projectService.IsProjectLoaded Then Return

            Dim newTask As New TaskItem() With {
                .Title = "New Task",
                .Status = TaskStatus.Backlog,
                .Priority = TaskPriority.None
            }

            ' The draft is added only when the editor returns True, so cancelling discards it.
            ' RefreshTasks then takes the collection again and refilters.
            If _dialogService.ShowTaskEditor(newTask) Then
                _projectService.CurrentProject.Tasks.Add(newTask)
                _projectService.MarkDirty()
                RefreshTasks()
            End If
        End Sub

        Private Sub OnEditTask()
            If SelectedTask Is Nothing Then Return

            ' The editor changes the selected object in place, so filtering and sort order may now
            ' differ; reapplying filters places the edited task correctly.
            If _dialogService.ShowTaskEditor(SelectedTask) Then
                _projectService.MarkDirty()
                ApplyFilters()
            End If
        End Sub

        Private Sub OnDeleteTask()
            If SelectedTask Is Nothing Then Return

            ' The task title appears in the prompt; nothing is removed unless the user confirms.
            Dim confirm = _dialogService.ShowConfirmation(
                "Delete Task",
                $"Are you sure you want to delete '{SelectedTask.Title}'?")

            If confirm Then
                _projectService.CurrentProject.Tasks.Remove(SelectedTask)
                _projectService.MarkDirty()
                ' The selection is cleared after removal so edit and delete no longer point at the
                ' removed task.
                SelectedTask = Nothing
                RefreshTasks()
            End If
        End Sub

        ''' <summary>
        ''' Backing fields are set directly, with a notice raised for each, so that only the single
        ''' ApplyFilters at the end runs instead of one per setter. Sort and grouping choices are
        ''' kept.
        ''' </summary>
        Private Sub OnClearFilters()
            _searchText = String.Empty
            OnPropertyChanged(NameOf(SearchText))
            _filterStatus = Nothing
            OnPropertyChanged(NameOf(FilterStatus))
            _filterPriority = Nothing
            OnPropertyChanged(NameOf(FilterPriority))
            _filterPhase = Nothing
            OnPropertyChanged(NameOf(FilterPhase))
            _filterDepartment = Nothing
            OnPropertyChanged(NameOf(FilterDepartment))
            _filterAssignee = Nothing
            OnPropertyChanged(NameOf(FilterAssignee))
            _filterTag = Nothing
            OnPropertyChanged(NameOf(FilterTag))
            ApplyFilters()
        End Sub

        Private Sub OnBulkChangeStatus(newStatus As TaskStatus)

            ' A snapshot is taken in priority order: the multi-selection if it is non-empty, else
            ' the single selected task, else nothing. For example, with three tasks multi-selected
            ' and a different SelectedTask, only the three are updated.
            Dim tasksToUpdate As TaskItem() =
              If(SelectedTasks.Count > 0,
                SelectedTasks.ToArray(),
                If(SelectedTask IsNot Nothing, {SelectedTask}, Array.Empty(Of TaskItem)()))

            For Each t In tasksToUpdate
                ' Every status change goes through TaskStatusTransition.Apply rather than setting
                ' Status directly.
                TaskStatusTransition.Apply(t, newStatus)
            Next

            _projectService.MarkDirty()
            ApplyFilters()
        End Sub

#End Region

#Region "Task Operations"

        ''' <summary>
        ''' Safe to call at any time; with no project loaded it yields an empty list rather than
        ''' leaving _allTasks as Nothing.
        ''' </summary>
        Private Sub RefreshTasks()
            If _projectService.IsProjectLoaded Then
                _allTasks = _projectService.CurrentProject.Tasks
            Else
                _allTasks = New ObservableCollection(Of TaskItem)()
            End If

            OnPropertyChanged(NameOf(AllTasks))
            ApplyFilters()
        End Sub

        Private Sub ApplyFilters()
            ' Guards the window before RefreshTasks has set _allTasks.
            If _allTasks Is Nothing Then
                FilteredTasks = New ObservableCollection(Of TaskItem)()
                Return
            End If

            ' The query is built lazily. Each active filter adds another Where that narrows the
            ' result, and nothing is evaluated until the collection is built at the end.
            Dim filtered = _allTasks.AsEnumerable()

            ' Apply search text
            If Not String.IsNullOrWhiteSpace(SearchText) Then
                ' Both sides are lower-cased, so the search ignores case and matches part of the
                ' title or the description; "rep" matches a title of "Weekly Report".
                Dim searchLower = SearchText.ToLower()
                filtered = filtered.Where(Function(t) t.Title.ToLower().Contains(searchLower) OrElse
                                                      (t.Description IsNot Nothing AndAlso t.Description.ToLower().Contains(searchLower)))
            End If

            ' Apply status filter
            If FilterStatus.HasValue Then
                ' The filter properties are read when the query is enumerated, which happens later
                ' in this same method, so the values match those checked here.
                filtered = filtered.Where(Function(t) t.Status = FilterStatus.Value)
            End If

            ' Apply priority filter
            If FilterPriority.HasValue Then
                filtered = filtered.Where(Function(t) t.Priority = FilterPriority.Value)
            End If

            ' Apply phase filter
            If FilterPhase.HasValue Then
                filtered = filtered.Where(Function(t) t.PhaseId = FilterPhase.Value)
            End If

            ' Apply department filter
            If Not String.IsNullOrEmpty(FilterDepartment) Then
                ' Departments match in full while ignoring case, so "sales" selects tasks whose
                ' Department is "Sales".
                filtered = filtered.Where(Function(t) String.Equals(t.Department, FilterDepartment, StringComparison.OrdinalIgnoreCase))
            End If

            ' Apply assignee filter
            If FilterAssignee.HasValue Then
                ' A task with several assignees is kept if any one of them is the chosen person.
                filtered = filtered.Where(Function(t) t.AssigneeIds.Contains(FilterAssignee.Value))
            End If

            ' Apply tag filter
            If Not String.IsNullOrEmpty(FilterTag) Then
                ' Tasks without a tag collection are excluded rather than causing an error.
                filtered = filtered.Where(Function(t) t.Tags IsNot Nothing AndAlso t.Tags.Contains(FilterTag))
            End If

            ' Apply sorting
            Select Case SortBy
                Case "Title"
                    filtered = filtered.OrderBy(Function(t) t.Title)
                Case "DueDate"
                    ' Tasks with no due date sort as DateTime.MaxValue, so they come after every
                    ' dated task.
                    filtered = filtered.OrderBy(Function(t) If(t.DueDate, DateTime.MaxValue))
                Case "Priority"
                    ' Larger enum values of TaskPriority come first; status and department sort in
                    ' ascending order.
                    filtered = filtered.OrderByDescending(Function(t) t.Priority)
                Case "Status"
                    filtered = filtered.OrderBy(Function(t) t.Status)
                Case "Department"
                    filtered = filtered.OrderBy(Function(t) t.Department)
                Case "CreatedDate"
                    ' Newest tasks come first.
                    filtered = filtered.OrderByDescending(Function(t) t.CreatedDate)
                Case Else
                    filtered = filtered.OrderBy(Function(t) t.Title)
            End Select

            ' The query is run here, and the result replaces FilteredTasks through its setter.
            FilteredTasks = New ObservableCollection(Of TaskItem)(filtered)
        End Sub

        ''' <summary>
        ''' Returns the share of completed subtasks as a percentage from 0 to 100. For example, 3
        ''' completed out of 4 gives 75. A task with no subtask list, or an empty one, returns 0.
        ''' </summary>
        Public Function GetSubTaskProgress(task As TaskItem) As Double
            If task.SubTasks Is Nothing OrElse task.SubTasks.Count = 0 Then
                Return 0
            End If

            Dim completed As Integer = 0
            For Each st In task.SubTasks
                If st.IsCompleted Then completed += 1
            Next

            Return (CDbl(completed) / task.SubTasks.Count) * 100
        End Function

#End Region

#Region "Navigation"

        ''' <summary>
        ''' A Guid parameter selects the task with that Id from AllTasks, or clears the selection if
        ''' none matches. Any other parameter leaves the selection as it was. AllTasks is already
        ''' set because the constructor ran RefreshTasks.
        ''' </summary>
        Public Overrides Sub OnNavigatedTo(parameter As Object)
            ' If navigated with a specific task ID, select it
            If TypeOf parameter Is Guid Then
                Dim taskId = DirectCast(parameter, Guid)
                SelectedTask = AllTasks.FirstOrDefault(Function(t) t.Id = taskId)
            End If
        End Sub

#End Region

    End Class

End Namespace
