' Lets the user edit the settings of the currently loaded project. The constructor copies the
' project's values into bindable properties through LoadFromProject. Commands then edit those
' properties and the phase, department, tag and Kanban column collections. OnSave writes the
' scalar values and the Kanban column order and WIP limits back to the project, renumbers the
' phases, marks the project dirty and shows a confirmation. Phases, Departments and Tags are not
' assigned back in OnSave, so edits to them act on the collections that were read at load time.
' KanbanColumnSetting is the editable row type for one Kanban column.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports Pixonix.Licensing
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
    ''' <summary>
    ''' Each property setter goes through SetProperty from ViewModelBase. Validation messages come
    ''' from the ValidateProperty override at the end of the class.
    ''' </summary>
    Public Class ProjectSettingsViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Supplies the current project and its loaded state, and is told through MarkDirty when
        ''' settings have changed.
        ''' </summary>
        Private ReadOnly _projectService As IProjectService
        ''' <summary>
        ''' Used only to show the confirmation message after a save.
        ''' </summary>
        Private ReadOnly _dialogService As IDialogService

        ''' <summary>
        ''' The services are stored before LoadFromProject runs, because that method reads
        ''' _projectService. If no project is loaded, every property keeps its field default and the
        ''' collections stay Nothing.
        ''' </summary>
        Public Sub New(projectService As IProjectService, dialogService As IDialogService)
            _projectService = projectService
            _dialogService = dialogService
            LoadFromProject()
        End Sub

        ' --- General Properties ---

        Private _projectName As String = String.Empty
        ''' <summary>
        ''' Must not be blank or whitespace for SaveCommand to be enabled. ValidateProperty reports
        ''' the same rule to the view.
        ''' </summary>
        Public Property ProjectName As String
            Get
                Return _projectName
            End Get
            Set(value As String)
                SetProperty(_projectName, value, NameOf(ProjectName))
            End Set
        End Property

        Private _projectDescription As String = String.Empty
        Public Property ProjectDescription As String
            Get
                Return _projectDescription
            End Get
            Set(value As String)
                SetProperty(_projectDescription, value, NameOf(ProjectDescription))
            End Set
        End Property

        Private _projectStartDate As DateTime?
        ''' <summary>
        ''' Nullable so the view can show an empty date. A save needs both dates set, with the end
        ''' on or after the start.
        ''' </summary>
        Public Property ProjectStartDate As DateTime?
            Get
                Return _projectStartDate
            End Get
            Set(value As DateTime?)
                SetProperty(_projectStartDate, value, NameOf(ProjectStartDate))
            End Set
        End Property

        Private _projectEndDate As DateTime?
        Public Property ProjectEndDate As DateTime?
            Get
                Return _projectEndDate
            End Get
            Set(value As DateTime?)
                SetProperty(_projectEndDate, value, NameOf(ProjectEndDate))
            End Set
        End Property

        ' --- Template & Phases ---

        Private _templateName As String = String.Empty
        ''' <summary>
        ''' Filled from the project's Template value as text. OnSave never writes it back, so it
        ''' acts as a read-only display value.
        ''' </summary>
        Public Property TemplateName As String
            Get
                Return _templateName
            End Get
            Set(value As String)
                SetProperty(_templateName, value, NameOf(TemplateName))
            End Set
        End Property

        Private _phases As ObservableCollection(Of Phase)
        ''' <summary>
        ''' Each phase's SortOrder is kept equal to its position after any remove or move, and again
        ''' on save, through RenumberPhases.
        ''' </summary>
        Public Property Phases As ObservableCollection(Of Phase)
            Get
                Return _phases
            End Get
            Set(value As ObservableCollection(Of Phase))
                SetProperty(_phases, value, NameOf(Phases))
            End Set
        End Property

        ' --- Departments & Tags ---

        Private _departments As ObservableCollection(Of String)
        Public Property Departments As ObservableCollection(Of String)
            Get
                Return _departments
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_departments, value, NameOf(Departments))
            End Set
        End Property

        Private _tags As ObservableCollection(Of String)
        Public Property Tags As ObservableCollection(Of String)
            Get
                Return _tags
            End Get
            Set(value As ObservableCollection(Of String))
                SetProperty(_tags, value, NameOf(Tags))
            End Set
        End Property

        ' --- Settings (Preferences) ---

        Private _currencySymbol As String = "$"
        ''' <summary>
        ''' The "$" default shows only when no project is loaded. Otherwise LoadFromProject replaces
        ''' it with the project's stored symbol.
        ''' </summary>
        Public Property CurrencySymbol As String
            Get
                Return _currencySymbol
            End Get
            Set(value As String)
                SetProperty(_currencySymbol, value, NameOf(CurrencySymbol))
            End Set
        End Property

        Private _autoSaveInterval As Integer = 5
        ''' <summary>
        ''' Minutes between auto-saves. It must be at least 1 for SaveCommand to be enabled, even
        ''' when IsAutoSaveEnabled is False.
        ''' </summary>
        Public Property AutoSaveInterval As Integer
            Get
                Return _autoSaveInterval
            End Get
            Set(value As Integer)
                SetProperty(_autoSaveInterval, value, NameOf(AutoSaveInterval))
            End Set
        End Property

        Private _isAutoSaveEnabled As Boolean = True
        Public Property IsAutoSaveEnabled As Boolean
            Get
                Return _isAutoSaveEnabled
            End Get
            Set(value As Boolean)
                SetProperty(_isAutoSaveEnabled, value, NameOf(IsAutoSaveEnabled))
            End Set
        End Property

        ' --- New Item Text ---

        Private _newDepartmentText As String = String.Empty
        ''' <summary>
        ''' Input buffer for the add-department box. OnAddDepartment clears it after every non-blank
        ''' attempt, whether or not the value was added.
        ''' </summary>
        Public Property NewDepartmentText As String
            Get
                Return _newDepartmentText
            End Get
            Set(value As String)
                SetProperty(_newDepartmentText, value, NameOf(NewDepartmentText))
            End Set
        End Property

        Private _newTagText As String = String.Empty
        ''' <summary>
        ''' Input buffer for the add-tag box. OnAddTag clears it the same way.
        ''' </summary>
        Public Property NewTagText As String
            Get
                Return _newTagText
            End Get
            Set(value As String)
                SetProperty(_newTagText, value, NameOf(NewTagText))
            End Set
        End Property

        ' --- Commands ---

        Private _saveCommand As RelayCommand
        ''' <summary>
        ''' Created lazily on first access, so all bindings share one instance. The CanExecute
        ''' lambda is the single validity rule for saving. Example: start and end on the same day
        ''' passes because the comparison uses &gt;=; an end one day earlier disables the command.
        ''' </summary>
        Public ReadOnly Property SaveCommand As RelayCommand
            Get
                If _saveCommand Is Nothing Then
                    _saveCommand = New RelayCommand(
                        Sub(param) OnSave(),
                        Function(param)
                            ' AndAlso short-circuits, so the .Value reads at the end run only
                            ' after both HasValue checks have passed.
                            Return Not String.IsNullOrWhiteSpace(ProjectName) AndAlso
                                   AutoSaveInterval >= 1 AndAlso
                                   ProjectStartDate.HasValue AndAlso
                                   ProjectEndDate.HasValue AndAlso
                                   ProjectEndDate.Value >= ProjectStartDate.Value
                        End Function
                    )
                End If
                Return _saveCommand
            End Get
        End Property

        Private _addDepartmentCommand As RelayCommand
        ''' <summary>
        ''' Holds no CanExecute function, so the button stays enabled; OnAddDepartment itself
        ''' ignores blank input.
        ''' </summary>
        Public ReadOnly Property AddDepartmentCommand As RelayCommand
            Get
                If _addDepartmentCommand Is Nothing Then
                    _addDepartmentCommand = New RelayCommand(
                        Sub(param) OnAddDepartment()
                    )
                End If
                Return _addDepartmentCommand
            End Get
        End Property

        Private _removeDepartmentCommand As RelayCommand
        Public ReadOnly Property RemoveDepartmentCommand As RelayCommand
            Get
                If _removeDepartmentCommand Is Nothing Then
                    _removeDepartmentCommand = New RelayCommand(
                        Sub(param)
                            ' A parameter that is not a String, or is Nothing, is ignored. Remove
                            ' takes out only the first equal entry and does nothing if the value
                            ' is absent.
                            Dim dept As String = TryCast(param, String)
                            If dept IsNot Nothing Then
                                Departments.Remove(dept)
                            End If
                        End Sub
                    )
                End If
                Return _removeDepartmentCommand
            End Get
        End Property

        Private _addTagCommand As RelayCommand
        Public ReadOnly Property AddTagCommand As RelayCommand
            Get
                If _addTagCommand Is Nothing Then
                    _addTagCommand = New RelayCommand(
                        Sub(param) OnAddTag()
                    )
                End If
                Return _addTagCommand
            End Get
        End Property

        Private _removeTagCommand As RelayCommand
        Public ReadOnly Property RemoveTagCommand As RelayCommand
            Get
                If _removeTagCommand Is Nothing Then
                    _removeTagCommand = New RelayCommand(
                        Sub(param)
                            ' Same pattern as department removal: only a String parameter removes
                            ' the first matching tag.
                            Dim tag As String = TryCast(param, String)
                            If tag IsNot Nothing Then
                                Tags.Remove(tag)
                            End If
                        End Sub
                    )
                End If
                Return _removeTagCommand
            End Get
        End Property

        ' --- Phase Selection ---

        Private _selectedPhase As Phase
        ''' <summary>
        ''' The phase currently selected in the view. None of the phase commands here read it; they
        ''' act on the command parameter instead.
        ''' </summary>
        Public Property SelectedPhase As Phase
            Get
                Return _selectedPhase
            End Get
            Set(value As Phase)
                SetProperty(_selectedPhase, value, NameOf(SelectedPhase))
            End Set
        End Property

        ' --- Phase Commands ---

        Private _addPhaseCommand As RelayCommand
        Public ReadOnly Property AddPhaseCommand As RelayCommand
            Get
                If _addPhaseCommand Is Nothing Then
                    _addPhaseCommand = New RelayCommand(
                        Sub(param) OnAddPhase()
                    )
                End If
                Return _addPhaseCommand
            End Get
        End Property

        Private _removePhaseCommand As RelayCommand
        Public ReadOnly Property RemovePhaseCommand As RelayCommand
            Get
                If _removePhaseCommand Is Nothing Then
                    _removePhaseCommand = New RelayCommand(
                        Sub(param)
                            Dim targetPhase As Phase = TryCast(param, Phase)
                            If targetPhase IsNot Nothing Then
                                ' Removing a phase leaves a gap in SortOrder, for example 0,1,2
                                ' becoming 0,2. RenumberPhases closes the gap so the orders become
                                ' 0,1 again.
                                Phases.Remove(targetPhase)
                                RenumberPhases()
                            End If
                        End Sub
                    )
                End If
                Return _removePhaseCommand
            End Get
        End Property

        Private _movePhaseUpCommand As RelayCommand
        Public ReadOnly Property MovePhaseUpCommand As RelayCommand
            Get
                If _movePhaseUpCommand Is Nothing Then
                    _movePhaseUpCommand = New RelayCommand(
                        Sub(param)
                            Dim targetPhase As Phase = TryCast(param, Phase)
                            If targetPhase IsNot Nothing Then
                                Dim index As Integer = Phases.IndexOf(targetPhase)
                                ' IndexOf returns -1 for a phase that is not in the list. The > 0
                                ' test skips both that case and the first phase, which cannot move
                                ' up.
                                If index > 0 Then
                                    Phases.Move(index, index - 1)
                                    RenumberPhases()
                                End If
                            End If
                        End Sub
                    )
                End If
                Return _movePhaseUpCommand
            End Get
        End Property

        Private _movePhaseDownCommand As RelayCommand
        Public ReadOnly Property MovePhaseDownCommand As RelayCommand
            Get
                If _movePhaseDownCommand Is Nothing Then
                    _movePhaseDownCommand = New RelayCommand(
                        Sub(param)
                            Dim targetPhase As Phase = TryCast(param, Phase)
                            If targetPhase IsNot Nothing Then
                                Dim index As Integer = Phases.IndexOf(targetPhase)
                                ' Both bounds are needed here: index >= 0 skips a phase that is
                                ' not in the list, and index < Count - 1 skips the last phase.
                                ' Example: with 3 phases, only indexes 0 and 1 can move down.
                                If index >= 0 AndAlso index < Phases.Count - 1 Then
                                    Phases.Move(index, index + 1)
                                    RenumberPhases()
                                End If
                            End If
                        End Sub
                    )
                End If
                Return _movePhaseDownCommand
            End Get
        End Property

        ' --- Phase Helpers ---

        Private Sub OnAddPhase()
            ' The new phase goes after the highest existing order. Example: orders 0,1,2 give 3,
            ' and an empty list gives 0. If loaded orders have gaps, such as 0 and 5, the new
            ' phase gets 6 until the next renumber.
            Dim maxSortOrder As Integer = If(Phases.Count > 0, Phases.Max(Function(p) p.SortOrder) + 1, 0)
            Dim newPhase As New Phase With {
                .Name = "New Phase",
                .SortOrder = maxSortOrder,
                .Color = "#CBA6F7"
            }
            ' The new phase is appended at the end, so its list position matches its high
            ' SortOrder.
            Phases.Add(newPhase)
        End Sub

        ''' <summary>
        ''' Makes SortOrder equal to the list index, so the collection order is the single source of
        ''' truth. Example: after moving the third of three phases up, the orders read 0,1,2 in
        ''' their new positions.
        ''' </summary>
        Private Sub RenumberPhases()
            For i As Integer = 0 To Phases.Count - 1
                Phases(i).SortOrder = i
            Next
        End Sub

        ' --- Kanban Columns ---

        Private _kanbanColumns As ObservableCollection(Of KanbanColumnSetting)
        ''' <summary>
        ''' Rebuilt as a new collection on every load. The position of each item is its column order
        ''' when saving, so moves do not need a renumber step.
        ''' </summary>
        Public Property KanbanColumns As ObservableCollection(Of KanbanColumnSetting)
            Get
                Return _kanbanColumns
            End Get
            Set(value As ObservableCollection(Of KanbanColumnSetting))
                SetProperty(_kanbanColumns, value, NameOf(KanbanColumns))
            End Set
        End Property

        Private _moveColumnUpCommand As RelayCommand
        Public ReadOnly Property MoveColumnUpCommand As RelayCommand
            Get
                If _moveColumnUpCommand Is Nothing Then
                    _moveColumnUpCommand = New RelayCommand(
                        Sub(param)
                            Dim col As KanbanColumnSetting = TryCast(param, KanbanColumnSetting)
                            If col IsNot Nothing Then
                                Dim index As Integer = KanbanColumns.IndexOf(col)
                                ' Mirrors the phase move-up logic. No renumbering is needed
                                ' because OnSave reads the column order straight from the
                                ' positions.
                                If index > 0 Then KanbanColumns.Move(index, index - 1)
                            End If
                        End Sub
                    )
                End If
                Return _moveColumnUpCommand
            End Get
        End Property

        Private _moveColumnDownCommand As RelayCommand
        Public ReadOnly Property MoveColumnDownCommand As RelayCommand
            Get
                If _moveColumnDownCommand Is Nothing Then
                    _moveColumnDownCommand = New RelayCommand(
                        Sub(param)
                            Dim col As KanbanColumnSetting = TryCast(param, KanbanColumnSetting)
                            If col IsNot Nothing Then
                                Dim index As Integer = KanbanColumns.IndexOf(col)
                                ' Guards against a column that is not in the list and against the
                                ' last column, as in the phase move-down command.
                                If index >= 0 AndAlso index < KanbanColumns.Count - 1 Then
                                    KanbanColumns.Move(index, index + 1)
                                End If
                            End If
                        End Sub
                    )
                End If
                Return _moveColumnDownCommand
            End Get
        End Property

        ' --- Private Helpers ---

        Private Sub LoadFromProject()
            ' Without a loaded project there is nothing to copy, so the field defaults remain in
            ' place.
            If Not _projectService.IsProjectLoaded Then Return

            Dim currentProject As Project = _projectService.CurrentProject

            ProjectName = currentProject.Name
            ProjectDescription = currentProject.Description
            ProjectStartDate = currentProject.StartDate
            ProjectEndDate = currentProject.EndDate
            ' Converted to text for display; the template is never changed through this view
            ' model.
            TemplateName = currentProject.Template.ToString()
            Phases = currentProject.Phases
            Departments = currentProject.Settings.Departments
            Tags = currentProject.Settings.Tags
            CurrencySymbol = currentProject.Settings.CurrencySymbol
            AutoSaveInterval = currentProject.Settings.AutoSaveIntervalMinutes
            IsAutoSaveEnabled = currentProject.Settings.IsAutoSaveEnabled

            ' Load Kanban columns from settings
            Dim cols As New ObservableCollection(Of KanbanColumnSetting)()
            ' Columns without an entry in the WIP dictionary get 0. OnSave treats 0 as "no limit"
            ' and leaves it out again. Example: order A,B with limits {B:3} gives rows A with 0
            ' and B with 3.
            Dim wipDict As Dictionary(Of String, Integer) = currentProject.Settings.KanbanWipLimits
            For Each statusName As String In currentProject.Settings.KanbanColumnOrder
                Dim wip As Integer = 0
                If wipDict.ContainsKey(statusName) Then
                    wip = wipDict(statusName)
                End If
                ' DisplayName starts as a copy of the status name. Only StatusName is written back
                ' on save, so DisplayName changes are not persisted.
                cols.Add(New KanbanColumnSetting With {
                    .StatusName = statusName,
                    .DisplayName = statusName,
                    .WipLimit = wip
                })
            Next
            KanbanColumns = cols
        End Sub

        Private Sub OnSave()
            If Not _projectService.IsProjectLoaded Then Return
            ' Repeats the SaveCommand rule. This guarantees that the .Value reads below never hit
            ' an empty date, even if Execute is called without checking CanExecute first.
            If Not SaveCommand.CanExecute(Nothing) Then Return

            Dim currentProject As Project = _projectService.CurrentProject

            currentProject.Name = ProjectName
            currentProject.Description = ProjectDescription
            ' The nullable dates are unwrapped into the project's non-nullable fields, which is
            ' safe only because of the check above.
            currentProject.StartDate = ProjectStartDate.Value
            currentProject.EndDate = ProjectEndDate.Value
            currentProject.Settings.CurrencySymbol = CurrencySymbol
            currentProject.Settings.AutoSaveIntervalMinutes = AutoSaveInterval
            currentProject.Settings.IsAutoSaveEnabled = IsAutoSaveEnabled
            ' Renumbering here ensures the stored SortOrder values match the order the user sees,
            ' even if some path changed the list without renumbering.
            RenumberPhases()

            ' Sync Kanban columns back to settings
            Dim colOrder As New ObservableCollection(Of String)()
            Dim wipDict As New Dictionary(Of String, Integer)()
            For Each col As KanbanColumnSetting In KanbanColumns
                colOrder.Add(col.StatusName)
                ' Only positive limits are stored. Example: columns A with 0, B with 3 and C with
                ' -1 produce the order A,B,C and the limits {B:3}.
                If col.WipLimit > 0 Then
                    ' The indexer assignment overwrites any earlier entry, so duplicate status
                    ' names keep the limit of the last one.
                    wipDict(col.StatusName) = col.WipLimit
                End If
            Next
            currentProject.Settings.KanbanColumnOrder = colOrder
            currentProject.Settings.KanbanWipLimits = wipDict

            ' Flags the project as changed. This method itself does not write anything to disk.
            _projectService.MarkDirty()
            _dialogService.ShowMessage("Settings Saved", "Project settings have been updated.")
        End Sub

        Private Sub OnAddDepartment()
            ' Whitespace-only input is rejected, but accepted text is added exactly as typed,
            ' without trimming.
            If String.IsNullOrWhiteSpace(NewDepartmentText) Then Return
            ' The duplicate check uses ordinary string equality, so it is case-sensitive and
            ' treats leading or trailing spaces as different. "Dev" and "dev " are both accepted.
            If Not Departments.Contains(NewDepartmentText) Then
                Departments.Add(NewDepartmentText)
            End If
            NewDepartmentText = String.Empty
        End Sub

        Private Sub OnAddTag()
            If String.IsNullOrWhiteSpace(NewTagText) Then Return
            ' Same rule as departments: case-sensitive, untrimmed duplicate check, with the input
            ' box cleared either way.
            If Not Tags.Contains(NewTagText) Then
                Tags.Add(NewTagText)
            End If
            NewTagText = String.Empty
        End Sub

        ' --- Validation ---

        Protected Overrides Function ValidateProperty(propertyName As String) As String
            ' Returns an error message for the named property, or Nothing when it is valid.
            ' Properties not listed here are always valid.
            Select Case propertyName
                Case NameOf(ProjectName)
                    If String.IsNullOrWhiteSpace(ProjectName) Then
                        Return "Project name is required."
                    End If

                Case NameOf(ProjectEndDate)
                    ' The end-date check runs only when both dates are set, so a missing date is
                    ' not reported here even though it blocks saving.
                    If ProjectEndDate.HasValue AndAlso ProjectStartDate.HasValue Then
                        If ProjectEndDate.Value < ProjectStartDate.Value Then
                            Return "End date must be on or after start date."
                        End If
                    End If

                Case NameOf(ProjectStartDate)
                    If ProjectStartDate.HasValue AndAlso ProjectEndDate.HasValue Then
                        ' The same date comparison as the end-date case, phrased from the start
                        ' date's side. Changing one date does not re-validate the other from this
                        ' method.
                        If ProjectEndDate.Value < ProjectStartDate.Value Then
                            Return "Start date must be on or before end date."
                        End If
                    End If
            End Select

            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Editable row for one Kanban column. StatusName is the key used for the column order and the
    ''' WIP dictionary. Inheriting ObservableObject lets the view refresh when a field changes.
    ''' </summary>
    Public Class KanbanColumnSetting
        Inherits ObservableObject

        Private _statusName As String = String.Empty
        Public Property StatusName As String
            Get
                Return _statusName
            End Get
            Set(value As String)
                SetProperty(_statusName, value, NameOf(StatusName))
            End Set
        End Property

        Private _displayName As String = String.Empty
        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                SetProperty(_displayName, value, NameOf(DisplayName))
            End Set
        End Property

        Private _wipLimit As Integer
        ''' <summary>
        ''' 0 means no limit. On save, any value of 0 or below is left out of the project's WIP
        ''' limits.
        ''' </summary>
        Public Property WipLimit As Integer
            Get
                Return _wipLimit
            End Get
            Set(value As Integer)
                SetProperty(_wipLimit, value, NameOf(WipLimit))
            End Set
        End Property
    End Class

End Namespace
