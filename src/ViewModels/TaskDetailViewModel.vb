' Holds an editable copy of one task for a detail dialog and writes it back only when the user
' saves. The constructor copies the scalar fields and the sub-tasks from the task. It also
' resolves the task's assignee, asset and dependency IDs against the current project into
' collections of objects. Commands edit these collections and raise change notices for the derived
' Available lists and the progress value, which are rebuilt on every read. Save checks the same
' rules as the save predicate, copies everything back onto the task, applies the status through
' TaskStatusTransition and raises RequestClose, while cancel raises RequestClose without touching
' the task.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels

    ''' <summary>
    ''' ViewModel for the task detail popup window.
    ''' Supports editing of all task properties with validation.
    ''' </summary>
    Public Class TaskDetailViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Source of the current project. Every Available list and the ID lookups in the
        ''' constructor read from it, and each falls back to empty when no project is loaded.
        ''' </summary>
        Private ReadOnly _projectService As IProjectService
        ''' <summary>
        ''' The task being edited. It is left untouched until OnSave writes the edited values onto
        ''' it.
        ''' </summary>
        Private ReadOnly _task As TaskItem
        ''' <summary>
        ''' Set to true only by a successful OnSave and to false by OnCancel, in both cases just
        ''' before RequestClose is raised.
        ''' </summary>
        Private _saved As Boolean = False

        ''' <summary>Whether the task was saved.</summary>
        Public ReadOnly Property WasSaved As Boolean
            Get
                ' Callers read this after the close request to learn whether the save path or the
                ' cancel path ran.
                Return _saved
            End Get
        End Property

        ' ── Editable Properties ──────────────────────────────────────────────────

        Private _title As String
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Each editable property stores its value through the base class SetProperty,
                ' passing its own name. The constructor writes the backing fields directly
                ' instead, so loading the task goes through none of these setters.
                SetProperty(_title, value, "Title")
            End Set
        End Property

        Private _description As String
        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetProperty(_description, value, "Description")
            End Set
        End Property

        Private _status As TaskStatus
        Public Property Status As TaskStatus
            Get
                Return _status
            End Get
            Set(value As TaskStatus)
                ' Kept apart from the task until save, where it is applied through
                ' TaskStatusTransition rather than assigned like the other fields.
                SetProperty(_status, value, "Status")
            End Set
        End Property

        Private _priority As TaskPriority
        Public Property Priority As TaskPriority
            Get
                Return _priority
            End Get
            Set(value As TaskPriority)
                SetProperty(_priority, value, "Priority")
            End Set
        End Property

        Private _phaseId As Guid
        Public Property PhaseId As Guid
            Get
                Return _phaseId
            End Get
            Set(value As Guid)
                SetProperty(_phaseId, value, "PhaseId")
            End Set
        End Property

        Private _department As String
        Public Property Department As String
            Get
                Return _department
            End Get
            Set(value As String)
                SetProperty(_department, value, "Department")
            End Set
        End Property

        Private _color As String
        Public Property Color As String
            Get
                Return _color
            End Get
            Set(value As String)
                SetProperty(_color, value, "Color")
            End Set
        End Property

        Private _dueDate As DateTime?
        Public Property DueDate As DateTime?
            Get
                Return _dueDate
            End Get
            Set(value As DateTime?)
                ' Checked against StartDate both in ValidateProperty and in the save predicate.
                ' Either date may be empty, and then no ordering rule applies.
                SetProperty(_dueDate, value, "DueDate")
            End Set
        End Property

        Private _startDate As DateTime?
        Public Property StartDate As DateTime?
            Get
                Return _startDate
            End Get
            Set(value As DateTime?)
                SetProperty(_startDate, value, "StartDate")
            End Set
        End Property

        Private _estimatedHours As Double?
        Public Property EstimatedHours As Double?
            Get
                Return _estimatedHours
            End Get
            Set(value As Double?)
                ' Both hour values may be empty. When set, they must be zero or more for saving to
                ' be allowed.
                SetProperty(_estimatedHours, value, "EstimatedHours")
            End Set
        End Property

        Private _actualHours As Double?
        Public Property ActualHours As Double?
            Get
                Return _actualHours
            End Get
            Set(value As Double?)
                SetProperty(_actualHours, value, "ActualHours")
            End Set
        End Property

        Private _isMilestone As Boolean
        Public Property IsMilestone As Boolean
            Get
                Return _isMilestone
            End Get
            Set(value As Boolean)
                SetProperty(_isMilestone, value, "IsMilestone")
            End Set
        End Property

        ''' <summary>Tags entered as comma-separated text.</summary>
        Private _tagsText As String
        Public Property TagsText As String
            Get
                Return _tagsText
            End Get
            Set(value As String)
                ' Free text edited by the user. It is turned back into a tag list only in OnSave.
                SetProperty(_tagsText, value, "TagsText")
            End Set
        End Property

        ''' <summary>Editable sub-tasks collection.</summary>
        Private _subTasks As ObservableCollection(Of SubTask)
        Public Property SubTasks As ObservableCollection(Of SubTask)
            Get
                Return _subTasks
            End Get
            Set(value As ObservableCollection(Of SubTask))
                ' Holds copies of the task's sub-tasks made in the constructor, so toggling or
                ' adding here does not reach the task unless it is saved.
                SetProperty(_subTasks, value, "SubTasks")
            End Set
        End Property

        ''' <summary>Assigned people to this task.</summary>
        Private _assignedPeople As ObservableCollection(Of Person)
        Public Property AssignedPeople As ObservableCollection(Of Person)
            Get
                Return _assignedPeople
            End Get
            Set(value As ObservableCollection(Of Person))
                ' Holds the project's own Person objects, not copies. Only their Ids are written
                ' back to the task.
                SetProperty(_assignedPeople, value, "AssignedPeople")
            End Set
        End Property

        ''' <summary>Linked assets on this task.</summary>
        Private _linkedAssets As ObservableCollection(Of Asset)
        Public Property LinkedAssets As ObservableCollection(Of Asset)
            Get
                Return _linkedAssets
            End Get
            Set(value As ObservableCollection(Of Asset))
                SetProperty(_linkedAssets, value, "LinkedAssets")
            End Set
        End Property

        ''' <summary>Dependencies for this task.</summary>
        Private _dependencies As ObservableCollection(Of TaskItem)
        Public Property Dependencies As ObservableCollection(Of TaskItem)
            Get
                Return _dependencies
            End Get
            Set(value As ObservableCollection(Of TaskItem))
                SetProperty(_dependencies, value, "Dependencies")
            End Set
        End Property

        ''' <summary>Available phases for this task.</summary>
        Public ReadOnly Property AvailablePhases As ObservableCollection(Of Phase)
            Get
                If _projectService.IsProjectLoaded Then
                    ' Returns the project's live phase collection rather than a copy, unlike the
                    ' filtered lists below.
                    Return _projectService.CurrentProject.Phases
                End If
                Return New ObservableCollection(Of Phase)()
            End Get
        End Property

        ''' <summary>Available departments for this task.</summary>
        Public ReadOnly Property AvailableDepartments As ObservableCollection(Of String)
            Get
                If _projectService.IsProjectLoaded Then
                    ' Returns the project settings' department list directly, neither filtered nor
                    ' copied.
                    Return _projectService.CurrentProject.Settings.Departments
                End If
                Return New ObservableCollection(Of String)()
            End Get
        End Property

        ''' <summary>All people available for assignment (not already assigned).</summary>
        Public ReadOnly Property AvailablePeople As ObservableCollection(Of Person)
            Get
                If _projectService.IsProjectLoaded Then
                    ' Built anew on each read, so it only reflects a change to AssignedPeople when
                    ' bound views read it again after a change notice. The assign and unassign
                    ' commands raise that notice.
                    Return New ObservableCollection(Of Person)(
                        _projectService.CurrentProject.People.Where(Function(p) Not AssignedPeople.Any(Function(a) a.Id = p.Id)))
                End If
                Return New ObservableCollection(Of Person)()
            End Get
        End Property

        ''' <summary>All assets available for linking (not already linked).</summary>
        Public ReadOnly Property AvailableAssets As ObservableCollection(Of Asset)
            Get
                If _projectService.IsProjectLoaded Then
                    ' Follows the same pattern as AvailablePeople: project assets whose Id is not
                    ' already in LinkedAssets, recomputed on every read.
                    Return New ObservableCollection(Of Asset)(
                        _projectService.CurrentProject.Assets.Where(Function(a) Not LinkedAssets.Any(Function(l) l.Id = a.Id)))
                End If
                Return New ObservableCollection(Of Asset)()
            End Get
        End Property

        ''' <summary>All tasks available as dependencies (excluding self and already added).</summary>
        Public ReadOnly Property AvailableTasks As ObservableCollection(Of TaskItem)
            Get
                If _projectService.IsProjectLoaded Then
                    ' Excludes the edited task by Id as well as tasks already in Dependencies. For
                    ' example, with project tasks A, B and C, editing A with B as a dependency
                    ' offers only C.
                    Return New ObservableCollection(Of TaskItem)(
                        _projectService.CurrentProject.Tasks.Where(Function(t) t.Id <> _task.Id AndAlso Not Dependencies.Any(Function(d) d.Id = t.Id)))
                End If
                Return New ObservableCollection(Of TaskItem)()
            End Get
        End Property

        ''' <summary>Percentage of completed sub-tasks (0–100).</summary>
        Public ReadOnly Property SubTaskProgress As Double
            Get
                ' No sub-tasks, or no collection at all, gives 0 rather than a division by zero.
                If SubTasks Is Nothing OrElse SubTasks.Count = 0 Then
                    Return 0.0
                End If
                Dim completed = 0
                For Each st In SubTasks
                    If st.IsCompleted Then completed += 1
                Next
                ' The VB / operator divides as floating point even with an Integer numerator. So 3
                ' completed of 4 gives 0.75 * 100 = 75, and 1 of 3 gives about 33.3 rather than 0.
                Return completed / SubTasks.Count * 100.0
            End Get
        End Property

        ' ── Commands ─────────────────────────────────────────────────────────────

        Private _addSubTaskCommand As RelayCommand
        Public ReadOnly Property AddSubTaskCommand As RelayCommand
            Get
                If _addSubTaskCommand Is Nothing Then
                    ' Each command is created on first read and cached in its field. Passing
                    ' Nothing as the second argument supplies no can-execute check.
                    _addSubTaskCommand = New RelayCommand(Sub(param) OnAddSubTask(), Nothing)
                End If
                Return _addSubTaskCommand
            End Get
        End Property

        Private _removeSubTaskCommand As RelayCommand
        Public ReadOnly Property RemoveSubTaskCommand As RelayCommand
            Get
                If _removeSubTaskCommand Is Nothing Then
                    _removeSubTaskCommand = New RelayCommand(
                        Sub(param)
                            ' Parameters of any other type are ignored silently. Removal uses the
                            ' collection's equality for SubTask, not a match by Id.
                            If TypeOf param Is SubTask Then
                                SubTasks.Remove(CType(param, SubTask))
                                ' SubTaskProgress is the only derived value that depends on the
                                ' sub-tasks, so it is the only one re-announced.
                                OnPropertyChanged(NameOf(SubTaskProgress))
                            End If
                        End Sub, Nothing)
                End If
                Return _removeSubTaskCommand
            End Get
        End Property

        Private _toggleSubTaskCommand As RelayCommand
        Public ReadOnly Property ToggleSubTaskCommand As RelayCommand
            Get
                If _toggleSubTaskCommand Is Nothing Then
                    _toggleSubTaskCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is SubTask Then
                                Dim st = CType(param, SubTask)
                                ' Flips the flag on the copied sub-task held in SubTasks, then
                                ' announces SubTaskProgress because that percentage is computed,
                                ' not stored.
                                st.IsCompleted = Not st.IsCompleted
                                OnPropertyChanged(NameOf(SubTaskProgress))
                            End If
                        End Sub, Nothing)
                End If
                Return _toggleSubTaskCommand
            End Get
        End Property

        Private _assignPersonCommand As RelayCommand
        Public ReadOnly Property AssignPersonCommand As RelayCommand
            Get
                If _assignPersonCommand Is Nothing Then
                    _assignPersonCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is Person Then
                                Dim person = CType(param, Person)
                                ' Duplicates are detected by Id, so a different Person object with
                                ' the same Id is also refused, and no notice is raised.
                                If Not AssignedPeople.Any(Function(p) p.Id = person.Id) Then
                                    AssignedPeople.Add(person)
                                    ' Re-announcing AvailablePeople lets bound views re-read the
                                    ' filtered list, from which the newly assigned person is now
                                    ' absent.
                                    OnPropertyChanged(NameOf(AvailablePeople))
                                End If
                            End If
                        End Sub, Nothing)
                End If
                Return _assignPersonCommand
            End Get
        End Property

        Private _unassignPersonCommand As RelayCommand
        Public ReadOnly Property UnassignPersonCommand As RelayCommand
            Get
                If _unassignPersonCommand Is Nothing Then
                    _unassignPersonCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is Person Then
                                ' Removal uses the collection's equality for Person rather than
                                ' the Id comparison used when assigning.
                                AssignedPeople.Remove(CType(param, Person))
                                OnPropertyChanged(NameOf(AvailablePeople))
                            End If
                        End Sub, Nothing)
                End If
                Return _unassignPersonCommand
            End Get
        End Property

        Private _linkAssetCommand As RelayCommand
        Public ReadOnly Property LinkAssetCommand As RelayCommand
            Get
                If _linkAssetCommand Is Nothing Then
                    _linkAssetCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is Asset Then
                                Dim asset = CType(param, Asset)
                                ' Uses the same Id guard as assigning people: a repeat link is
                                ' ignored and no notice is raised.
                                If Not LinkedAssets.Any(Function(a) a.Id = asset.Id) Then
                                    LinkedAssets.Add(asset)
                                    OnPropertyChanged(NameOf(AvailableAssets))
                                End If
                            End If
                        End Sub, Nothing)
                End If
                Return _linkAssetCommand
            End Get
        End Property

        Private _unlinkAssetCommand As RelayCommand
        Public ReadOnly Property UnlinkAssetCommand As RelayCommand
            Get
                If _unlinkAssetCommand Is Nothing Then
                    _unlinkAssetCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is Asset Then
                                LinkedAssets.Remove(CType(param, Asset))
                                ' The Available list is re-announced whether or not the asset was
                                ' actually present in LinkedAssets.
                                OnPropertyChanged(NameOf(AvailableAssets))
                            End If
                        End Sub, Nothing)
                End If
                Return _unlinkAssetCommand
            End Get
        End Property

        Private _addDependencyCommand As RelayCommand
        Public ReadOnly Property AddDependencyCommand As RelayCommand
            Get
                If _addDependencyCommand Is Nothing Then
                    _addDependencyCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is TaskItem Then
                                Dim depTask = CType(param, TaskItem)
                                ' Only duplicates by Id are refused here. Leaving the edited task
                                ' itself out of the choices happens in AvailableTasks.
                                If Not Dependencies.Any(Function(d) d.Id = depTask.Id) Then
                                    Dependencies.Add(depTask)
                                    OnPropertyChanged(NameOf(AvailableTasks))
                                End If
                            End If
                        End Sub, Nothing)
                End If
                Return _addDependencyCommand
            End Get
        End Property

        Private _removeDependencyCommand As RelayCommand
        Public ReadOnly Property RemoveDependencyCommand As RelayCommand
            Get
                If _removeDependencyCommand Is Nothing Then
                    _removeDependencyCommand = New RelayCommand(
                        Sub(param)
                            If TypeOf param Is TaskItem Then
                                Dependencies.Remove(CType(param, TaskItem))
                                ' Re-announces AvailableTasks so the removed dependency can be
                                ' offered again.
                                OnPropertyChanged(NameOf(AvailableTasks))
                            End If
                        End Sub, Nothing)
                End If
                Return _removeDependencyCommand
            End Get
        End Property

        Private _saveCommand As RelayCommand
        Public ReadOnly Property SaveCommand As RelayCommand
            Get
                If _saveCommand Is Nothing Then
                    _saveCommand = New RelayCommand(Sub(param) OnSave(),
                                         Function(param)
                                             ' Saving is allowed only when all of these hold: the
                                             ' title has non-space text, the due date is not
                                             ' before the start date when both are set, and both
                                             ' hour values are empty or zero or more. For example,
                                             ' a start on day 10 with a due date on day 9 disables
                                             ' saving, while leaving either date empty passes.
                                             Return Not String.IsNullOrWhiteSpace(Title) AndAlso
                                                    (Not StartDate.HasValue OrElse Not DueDate.HasValue OrElse DueDate.Value >= StartDate.Value) AndAlso
                                                    (Not EstimatedHours.HasValue OrElse EstimatedHours.Value >= 0) AndAlso
                                                    (Not ActualHours.HasValue OrElse ActualHours.Value >= 0)
                                         End Function)
                End If
                Return _saveCommand
            End Get
        End Property

        ''' <summary>Command to close without saving.</summary>
        Private _cancelCommand As RelayCommand
        Public ReadOnly Property CancelCommand As RelayCommand
            Get
                If _cancelCommand Is Nothing Then
                    ' Cancel has no precondition and never writes to the task.
                    _cancelCommand = New RelayCommand(Sub(param) OnCancel(), Nothing)
                End If
                Return _cancelCommand
            End Get
        End Property

        ''' <summary>Event raised to request dialog close.</summary>
        Public Event RequestClose As EventHandler

        ''' <summary>
        ''' Creates a new TaskDetailViewModel editing the provided task.
        ''' </summary>
        Public Sub New(task As TaskItem, projectService As IProjectService)
            ' The task must not be Nothing and its SubTasks must be a collection, since both are
            ' read without checks.
            _projectService = projectService
            _task = task

            ' Copy task properties to editable backing fields
            _title = task.Title
            _description = task.Description
            _status = task.Status
            _priority = task.Priority
            _phaseId = task.PhaseId
            _department = task.Department
            _color = task.Color
            _dueDate = task.DueDate
            _startDate = task.StartDate
            _estimatedHours = task.EstimatedHours
            _actualHours = task.ActualHours
            _isMilestone = task.IsMilestone
            ' Tags become comma-and-space text, so tags a and b give "a, b", which OnSave splits
            ' and trims back to a and b. A null tag list shows as empty text.
            _tagsText = If(task.Tags IsNot Nothing, String.Join(", ", task.Tags), String.Empty)

            ' Copy sub-tasks
            _subTasks = New ObservableCollection(Of SubTask)(
                task.SubTasks.Select(Function(st) New SubTask() With {.Id = st.Id, .Title = st.Title, .IsCompleted = st.IsCompleted, .SortOrder = st.SortOrder}))

            ' Initialize empty collections
            _assignedPeople = New ObservableCollection(Of Person)()
            _linkedAssets = New ObservableCollection(Of Asset)()
            _dependencies = New ObservableCollection(Of TaskItem)()

            ' Populate assigned people from AssigneeIds
            If _projectService.IsProjectLoaded Then
                ' Without a loaded project, the three collections stay empty. IDs with no match in
                ' the project are skipped, so they are absent from the lists written back on save.
                Dim project = _projectService.CurrentProject
                For Each personId In task.AssigneeIds
                    Dim person = project.People.FirstOrDefault(Function(x) x.Id = personId)
                    If person IsNot Nothing Then _assignedPeople.Add(person)
                Next

                ' Populate linked assets from AssetIds
                For Each assetId In task.AssetIds
                    Dim asset = project.Assets.FirstOrDefault(Function(a) a.Id = assetId)
                    If asset IsNot Nothing Then _linkedAssets.Add(asset)
                Next

                ' Populate dependencies
                For Each depId In task.DependencyIds
                    ' Dependencies hold the project's own TaskItem objects found by Id, in the
                    ' order given by DependencyIds.
                    Dim dep = project.Tasks.FirstOrDefault(Function(t) t.Id = depId)
                    If dep IsNot Nothing Then _dependencies.Add(dep)
                Next
            End If
        End Sub

        ' ── Command Handlers ──────────────────────────────────────────────────────

        Private Sub OnAddSubTask()
            ' SortOrder is the count before adding, so with three sub-tasks the new one gets 3 and
            ' lands at the end.
            Dim newSubTask As New SubTask() With {.Title = "New Sub-Task", .SortOrder = SubTasks.Count}
            SubTasks.Add(newSubTask)
            ' Adding a sub-task changes the denominator of SubTaskProgress, so the value is
            ' re-announced.
            OnPropertyChanged(NameOf(SubTaskProgress))
        End Sub

        Private Sub OnSave()
            ' Re-checks the save predicate, so calling OnSave while any rule fails writes nothing
            ' and raises no close request.
            If SaveCommand.CanExecute(Nothing) Then
                ' Apply editable fields back to task
                _task.Title = Title
                ' Every field except Status is copied straight from the view model. Status is
                ' applied afterwards through the transition helper.
                _task.Description = Description
                _task.Priority = Priority
                _task.PhaseId = PhaseId
                _task.Department = Department
                _task.Color = Color
                _task.DueDate = DueDate
                _task.StartDate = StartDate
                _task.EstimatedHours = EstimatedHours
                _task.ActualHours = ActualHours
                _task.IsMilestone = IsMilestone
                ' Split on commas and trimmed, with empty entries dropped; blank text saves an
                ' empty list.
                _task.Tags = If(TagsText, String.Empty).Split(","c).Select(Function(t) t.Trim()).Where(Function(t) t.Length > 0).ToList()

                ' Apply status transition
                TaskStatusTransition.Apply(_task, Status)

                ' Save sub-tasks back to task
                _task.SubTasks.Clear()
                ' The task's list is cleared and refilled with the edited copies in their current
                ' order, so removed sub-tasks are dropped. From here on, the task shares these
                ' SubTask objects with SubTasks.
                For Each st In SubTasks
                    _task.SubTasks.Add(st)
                Next

                ' Save assigned people back to task
                _task.AssigneeIds = New List(Of Guid)(AssignedPeople.Select(Function(p) p.Id))

                ' Save linked assets back to task
                _task.AssetIds = New List(Of Guid)(LinkedAssets.Select(Function(a) a.Id))

                ' Save dependencies back to task
                _task.DependencyIds = New List(Of Guid)(Dependencies.Select(Function(t) t.Id))

                ' Set before RequestClose so that a handler reading WasSaved during the event
                ' already sees true.
                _saved = True
                RaiseEvent RequestClose(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub OnCancel()
            ' Ensures any handler of this close request reads WasSaved as false.
            _saved = False
            RaiseEvent RequestClose(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Returns a message for an invalid property and Nothing otherwise. Only Title, DueDate and
        ''' StartDate have rules here, and they match part of the save predicate.
        ''' </summary>
        Protected Overrides Function ValidateProperty(propertyName As String) As String
            Select Case propertyName
                Case NameOf(Title)
                    If String.IsNullOrWhiteSpace(Title) Then
                        Return "Title is required."
                    End If

                ' DueDate and StartDate test the same pair of dates, each with its own wording, so
                ' whichever of the two is checked reports the conflict. Equal dates pass both
                ' checks.
                Case NameOf(DueDate)
                    If DueDate.HasValue AndAlso StartDate.HasValue AndAlso DueDate.Value < StartDate.Value Then
                        Return "Due date must be on or after start date."
                    End If

                Case NameOf(StartDate)
                    If StartDate.HasValue AndAlso DueDate.HasValue AndAlso DueDate.Value < StartDate.Value Then
                        Return "Start date must be on or before due date."
                    End If
            End Select
            ' Any other property name, and any checked property that passes its rule, falls
            ' through to Nothing.
            Return Nothing
        End Function
    End Class

End Namespace
