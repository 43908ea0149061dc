' Backs the main window shell: it forwards navigation requests to the navigation service, keeps
' the title and status-bar text in step with the loaded project, and puts four screens behind a
' licence check. It also derives the sidebar layout from two flags, runs undo/redo and drives the
' global search popup. Project-service events all funnel into RefreshProjectState, which rebuilds
' the status text from the current project each time. Licence changes re-raise IsLicensed, refresh
' that text and move the user off a gated screen. File operations are handed to ProjectWorkflow,
' and each command is created lazily on first access.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class ShellViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _navigationService As INavigationService
    Private ReadOnly _dialogService As IDialogService
    Private ReadOnly _settingsService As ISettingsService
    ''' <summary>
    ''' Not injected; it is taken from the project service in the constructor so that undo and redo
    ''' act on the project service's own history.
    ''' </summary>
    Private ReadOnly _undoRedoService As UndoRedoService
    Private ReadOnly _licenseService As LicenseService

#Region "Constructor"
    Sub New(projectService As IProjectService,
            navigationService As INavigationService,
            dialogService As IDialogService,
            settingsService As ISettingsService,
            licenseService As LicenseService)
        _projectService = projectService
        _navigationService = navigationService
        _dialogService = dialogService
        _settingsService = settingsService
        _licenseService = licenseService
        ' The History object is read once here and kept in a ReadOnly field, so the shell keeps
        ' this instance even if the service later exposes a different one.
        _undoRedoService = _projectService.History

        ' Set through the backing field so no change notification fires during construction;
        ' _isSidebarVisible already starts True through its initializer.
        _isSidebarExpanded = True

        ' These lambda handlers are never removed, so the shell stays subscribed for its whole
        ' lifetime. The four project events all go to RefreshProjectState, which recomputes
        ' everything rather than patching individual values.
        AddHandler _licenseService.StatusChanged, Sub(s, e) OnLicenseStatusChanged()
        AddHandler _projectService.ProjectLoaded, Sub(s, e) RefreshProjectState()
        AddHandler _projectService.ProjectSaved, Sub(s, e) RefreshProjectState()
        AddHandler _projectService.ProjectClosed, Sub(s, e) RefreshProjectState()
        AddHandler _projectService.ProjectModified, Sub(s, e) RefreshProjectState()
        AddHandler _projectService.AutoSaved, Sub(s, e) OnAutoSaved()
        ' The getter of CurrentViewModel reads straight from the navigation service, so raising
        ' the notification here is enough for bindings to pick up the new screen.
        AddHandler _navigationService.Navigated, Sub(s, e) OnPropertyChanged(NameOf(CurrentViewModel))
    End Sub
#End Region

#Region "Properties"
    Private _currentViewModel As ViewModelBase
    Public Property CurrentViewModel As ViewModelBase
        Get
            ' The value shown always comes from the navigation service; the setter only writes the
            ' backing field, which this getter never reads.
            Return _navigationService.CurrentViewModel
        End Get
        Set(value As ViewModelBase)
            SetProperty(_currentViewModel, value, NameOf(CurrentViewModel))
        End Set
    End Property

    ''' <summary>
    ''' Default title while no project is loaded; RefreshProjectState puts the same text back when a
    ''' project closes.
    ''' </summary>
    Private _projectName As String = "Phantom Planner"
    Public Property ProjectName As String
        Get
            Return _projectName
        End Get
        Set(value As String)
            SetProperty(_projectName, value, NameOf(ProjectName))
        End Set
    End Property

    Private _saveStatus As String = String.Empty
    Public Property SaveStatus As String
        Get
            Return _saveStatus
        End Get
        Set(value As String)
            SetProperty(_saveStatus, value, NameOf(SaveStatus))
        End Set
    End Property

    Private _taskProgressText As String = String.Empty
    Public Property TaskProgressText As String
        Get
            Return _taskProgressText
        End Get
        Set(value As String)
            SetProperty(_taskProgressText, value, NameOf(TaskProgressText))
        End Set
    End Property

    Private _budgetProgressText As String = String.Empty
    Public Property BudgetProgressText As String
        Get
            Return _budgetProgressText
        End Get
        Set(value As String)
            SetProperty(_budgetProgressText, value, NameOf(BudgetProgressText))
        End Set
    End Property

    Private _isSidebarExpanded As Boolean
    Public Property IsSidebarExpanded As Boolean
        Get
            Return _isSidebarExpanded
        End Get
        Set(value As Boolean)
            ' The derived width and label visibility are re-raised only when SetProperty reports
            ' that the flag actually changed.
            If SetProperty(_isSidebarExpanded, value, NameOf(IsSidebarExpanded)) Then
                OnPropertyChanged(NameOf(SidebarWidth))
                OnPropertyChanged(NameOf(SidebarLabelVisibility))
            End If
        End Set
    End Property

    Private _isSidebarVisible As Boolean = True
    Public Property IsSidebarVisible As Boolean
        Get
            Return _isSidebarVisible
        End Get
        Set(value As Boolean)
            SetProperty(_isSidebarVisible, value, NameOf(IsSidebarVisible))
        End Set
    End Property

    ''' <summary>
    ''' Hidden wins over expanded: visible and expanded gives 180, visible and collapsed gives 48,
    ''' and hidden gives 0 whatever the expanded flag is.
    ''' </summary>
    Public ReadOnly Property SidebarWidth As Double
        Get
            If Not _isSidebarVisible Then Return 0
            Return If(_isSidebarExpanded, 180, 48)
        End Get
    End Property

    ''' <summary>
    ''' Labels show only when the sidebar is both visible and expanded, so the 48-wide collapsed
    ''' strip shows icons only.
    ''' </summary>
    Public ReadOnly Property SidebarLabelVisibility As Boolean
        Get
            Return _isSidebarExpanded AndAlso _isSidebarVisible
        End Get
    End Property

    ''' <summary>
    ''' Breakpoints: 1200 or wider is visible and expanded, 800 up to below 1200 is visible and
    ''' collapsed, and narrower is hidden. For example, a width of 1000 gives a collapsed sidebar of
    ''' width 48. Both flags are overwritten, so any manual toggle is replaced on the next call.
    ''' </summary>
    Public Sub UpdateSidebarForWidth(windowWidth As Double)
        If windowWidth >= 1200 Then
            _isSidebarVisible = True
            _isSidebarExpanded = True
        ElseIf windowWidth >= 800 Then
            _isSidebarVisible = True
            _isSidebarExpanded = False
        Else
            ' Narrow window: hide sidebar
            _isSidebarVisible = False
            _isSidebarExpanded = False
        End If
        ' The fields were written directly, bypassing the setters, so all four notifications are
        ' raised here every time, even when nothing changed.
        OnPropertyChanged(NameOf(IsSidebarVisible))
        OnPropertyChanged(NameOf(IsSidebarExpanded))
        OnPropertyChanged(NameOf(SidebarWidth))
        OnPropertyChanged(NameOf(SidebarLabelVisibility))
    End Sub

    Private _isProjectLoaded As Boolean
    Public Property IsProjectLoaded As Boolean
        Get
            Return _isProjectLoaded
        End Get
        Set(value As Boolean)
            SetProperty(_isProjectLoaded, value, NameOf(IsProjectLoaded))
        End Set
    End Property

    Private _navigateCommand As RelayCommand
    Public ReadOnly Property NavigateCommand As RelayCommand
        Get
            If _navigateCommand Is Nothing Then
                ' Enabled only while a project is loaded. The untyped parameter is handed to
                ' OnNavigate, which takes a String, so it is expected to be one of the names
                ' matched there.
                _navigateCommand = New RelayCommand(Sub(param) OnNavigate(param), Function(param) _projectService.IsProjectLoaded)
            End If
            Return _navigateCommand
        End Get
    End Property

    Private _newProjectCommand As RelayCommand
    Public ReadOnly Property NewProjectCommand As RelayCommand
        Get
            If _newProjectCommand Is Nothing Then
                ' New and Open have no can-execute check, so they work with or without a loaded
                ' project.
                _newProjectCommand = New RelayCommand(Sub(param) OnNewProject())
            End If
            Return _newProjectCommand
        End Get
    End Property

    Private _openProjectCommand As RelayCommand
    Public ReadOnly Property OpenProjectCommand As RelayCommand
        Get
            If _openProjectCommand Is Nothing Then
                _openProjectCommand = New RelayCommand(Sub(param) OnOpenProject())
            End If
            Return _openProjectCommand
        End Get
    End Property

    Private _saveProjectCommand As RelayCommand
    Public ReadOnly Property SaveProjectCommand As RelayCommand
        Get
            If _saveProjectCommand Is Nothing Then
                _saveProjectCommand = New RelayCommand(Sub(param) OnSaveProject(), Function(param) _projectService.IsProjectLoaded)
            End If
            Return _saveProjectCommand
        End Get
    End Property

    Private _saveAsCommand As RelayCommand
    Public ReadOnly Property SaveAsCommand As RelayCommand
        Get
            If _saveAsCommand Is Nothing Then
                _saveAsCommand = New RelayCommand(Sub(param) OnSaveAs(), Function(param) _projectService.IsProjectLoaded)
            End If
            Return _saveAsCommand
        End Get
    End Property

    Private _toggleSidebarCommand As RelayCommand
    Public ReadOnly Property ToggleSidebarCommand As RelayCommand
        Get
            If _toggleSidebarCommand Is Nothing Then
                ' A hidden sidebar (narrow window) comes back expanded on the first click;
                ' otherwise the click flips between expanded and collapsed.
                _toggleSidebarCommand = New RelayCommand(Sub(param)
                                                             If Not _isSidebarVisible Then
                                                                 ' Sidebar hidden: bring it out expanded
                                                                 IsSidebarVisible = True
                                                                 IsSidebarExpanded = True
                                                             Else
                                                                 IsSidebarExpanded = Not IsSidebarExpanded
                                                             End If
                                                             ' Raised again because the IsSidebarVisible setter
                                                             ' does not notify SidebarWidth or
                                                             ' SidebarLabelVisibility on its own.
                                                             OnPropertyChanged(NameOf(SidebarWidth))
                                                             OnPropertyChanged(NameOf(SidebarLabelVisibility))
                                                         End Sub)
            End If
            Return _toggleSidebarCommand
        End Get
    End Property

    Private _undoCommand As RelayCommand
    Public ReadOnly Property UndoCommand As RelayCommand
        Get
            If _undoCommand Is Nothing Then
                _undoCommand = New RelayCommand(Sub(param)
                                                    ' Commit any pending debounced edit first, so this click undoes
                                                    ' the user's actual last change.
                                                    _projectService.FlushPendingChanges()
                                                    _undoRedoService.Undo()
                                                    ' After the history changes the project, the current
                                                    ' screen is reloaded so it shows the restored state.
                                                    _navigationService.RefreshCurrent()
                                                End Sub, Function(param) _undoRedoService.CanUndo)
            End If
            Return _undoCommand
        End Get
    End Property

    Private _redoCommand As RelayCommand
    Public ReadOnly Property RedoCommand As RelayCommand
        Get
            If _redoCommand Is Nothing Then
                _redoCommand = New RelayCommand(Sub(param)
                                                    ' Same flush as in undo, so a pending debounced edit
                                                    ' lands in the history before redo runs.
                                                    _projectService.FlushPendingChanges()
                                                    _undoRedoService.Redo()
                                                    _navigationService.RefreshCurrent()
                                                End Sub, Function(param) _undoRedoService.CanRedo)
            End If
            Return _redoCommand
        End Get
    End Property

    Public ReadOnly Property UndoRedoService As UndoRedoService
        Get
            Return _undoRedoService
        End Get
    End Property

    Public ReadOnly Property IsLicensed As Boolean
        Get
            Return _licenseService.IsLicensed
        End Get
    End Property

    Private _licenseCommand As RelayCommand
    Public ReadOnly Property LicenseCommand As RelayCommand
        Get
            If _licenseCommand Is Nothing Then
                _licenseCommand = New RelayCommand(Sub(param) ShowLicenseDialog())
            End If
            Return _licenseCommand
        End Get
    End Property

    ''' <summary>
    ''' Owner is set only when a main window exists and is loaded, which is not the case during
    ''' early startup. Returns the licence state after the dialog closes, so callers can decide
    ''' whether to continue.
    ''' </summary>
    Private Function ShowLicenseDialog() As Boolean
        Dim dialog As New Views.Dialogs.LicenseDialog(_licenseService)
        Dim win = Application.Current.MainWindow
        If win IsNot Nothing AndAlso win.IsLoaded Then dialog.Owner = win
        dialog.ShowDialog()
        Return _licenseService.IsLicensed
    End Function

    ''' <summary>
    ''' Navigation to any of these view-model types must pass EnsureLicensedFor, and losing a
    ''' licence while one of them is shown triggers the redirect in OnLicenseStatusChanged.
    ''' </summary>
    Private Shared ReadOnly LicensedViewModels As Type() = {
        GetType(BudgetOverviewViewModel),
        GetType(PeopleListViewModel),
        GetType(AssetListViewModel),
        GetType(NotesViewModel)
    }

    ''' <summary>
    ''' Checks in order: an ungated type passes, a licensed user passes, and otherwise the dialog
    ''' decides. For example, an unlicensed user opening Notes who activates a licence in the dialog
    ''' gets True, and navigation goes ahead.
    ''' </summary>
    Private Function EnsureLicensedFor(vmType As Type) As Boolean
        If Not LicensedViewModels.Contains(vmType) Then Return True
        If _licenseService.IsLicensed Then Return True
        Return ShowLicenseDialog()
    End Function

    Private Sub NavigateGated(Of T As ViewModelBase)(Optional parameter As Object = Nothing)
        If Not EnsureLicensedFor(GetType(T)) Then Return
        ' The parameterless overload is used when nothing is passed; search results pass the
        ' entity Id.
        If parameter Is Nothing Then _navigationService.NavigateTo(Of T)() Else _navigationService.NavigateTo(Of T)(parameter)
    End Sub

    Private Sub OnLicenseStatusChanged()
        OnPropertyChanged(NameOf(IsLicensed))
        ' Refreshed because the budget text depends on the licence state.
        RefreshProjectState()

        ' If the user just lost their licence on a gated screen, redirect to
        ' Dashboard.
        Dim current = _navigationService.CurrentViewModel
        ' The redirect happens only with a project loaded and only when the current screen is one
        ' of the gated types.
        If Not _licenseService.IsLicensed AndAlso current IsNot Nothing AndAlso
           LicensedViewModels.Contains(current.GetType()) AndAlso
           _projectService.IsProjectLoaded Then
            _navigationService.NavigateTo(Of DashboardViewModel)()
        End If
    End Sub
#End Region

#Region "Commands"
    Private Sub OnNavigate(target As String)
        ' An unmatched name does nothing. People, Assets, Budget and Notes go through the licence
        ' gate; the others navigate directly.
        Select Case target
            Case "Dashboard" : _navigationService.NavigateTo(Of DashboardViewModel)()
            Case "Tasks" : _navigationService.NavigateTo(Of TaskListViewModel)()
            Case "Board" : _navigationService.NavigateTo(Of KanbanBoardViewModel)()
            Case "Schedule" : _navigationService.NavigateTo(Of GanttChartViewModel)()
            Case "People" : NavigateGated(Of PeopleListViewModel)()
            Case "Assets" : NavigateGated(Of AssetListViewModel)()
            Case "Budget" : NavigateGated(Of BudgetOverviewViewModel)()
            Case "Timeline" : _navigationService.NavigateTo(Of TimelineViewModel)()
            Case "Notes" : NavigateGated(Of NotesViewModel)()
            Case "Settings" : _navigationService.NavigateTo(Of ProjectSettingsViewModel)()
        End Select
    End Sub

    Private Sub OnNewProject()
        ' The wizard returns Nothing when cancelled. Because of AndAlso, ConfirmReplacement runs
        ' only after a new project was produced, so the user is asked about the open project after
        ' filling in the wizard.
        Dim newProject = _dialogService.ShowNewProjectWizard()
        If newProject IsNot Nothing AndAlso ProjectWorkflow.ConfirmReplacement(_projectService, _dialogService, _settingsService) Then
            _projectService.LoadNewProject(newProject)
            _navigationService.NavigateTo(Of TaskListViewModel)()
            ' Called with False, the Save As flag used by OnSaveAs, right after loading, so the
            ' new project goes through the normal save workflow.
            ProjectWorkflow.Save(_projectService, _dialogService, _settingsService, False)
        End If
    End Sub

    Private Sub OnOpenProject()
        ' A null or empty path means the dialog was cancelled, and nothing else happens.
        Dim filePath = _dialogService.ShowOpenFileDialog("Phantom Project (*.phantom)|*.phantom")
        If Not String.IsNullOrEmpty(filePath) Then
            ' The screen changes only when ProjectWorkflow.Open reports success; a failed or
            ' declined open leaves the current view in place.
            If ProjectWorkflow.Open(_projectService, _dialogService, _settingsService, filePath) Then
                _navigationService.NavigateTo(Of TaskListViewModel)()
            End If
        End If
    End Sub

    Private Sub OnSaveProject()
        ProjectWorkflow.Save(_projectService, _dialogService, _settingsService, False)
    End Sub

    Private Sub OnSaveAs()
        ' Differs from OnSaveProject only in the True flag, which requests Save As behaviour from
        ' ProjectWorkflow.
        ProjectWorkflow.Save(_projectService, _dialogService, _settingsService, True)
    End Sub
#End Region

#Region "Project State"
    ''' <summary>
    ''' Rebuilds all status text from the current project. For example, 3 of 8 tasks with status
    ''' Done gives "Tasks: 3/8 done".
    ''' </summary>
    Private Sub RefreshProjectState()
        IsProjectLoaded = _projectService.IsProjectLoaded

        If _projectService.IsProjectLoaded Then
            Dim project = _projectService.CurrentProject
            ' An empty or null project name is shown as "Untitled".
            ProjectName = If(String.IsNullOrEmpty(project.Name), "Untitled", project.Name)

            Dim totalTasks = project.Tasks.Count
            Dim doneTasks = project.Tasks.Where(Function(t) t.Status = TaskStatus.Done).Count()
            TaskProgressText = $"Tasks: {doneTasks}/{totalTasks} done"

            Dim totalBudget = project.BudgetCategories.Sum(Function(c) c.PlannedAmount)
            Dim totalSpent = project.BudgetCategories.Sum(Function(c) c.ActualAmount)

            ' The licence check comes first, so an unlicensed user sees no budget figures even
            ' though the totals were computed above.
            If Not _licenseService.IsLicensed Then
                BudgetProgressText = "Budget: 🔒 licence required"
            ElseIf totalBudget > 0 Then
                ' Planned 2000 and spent 500 gives 25; F0 rounds to whole numbers, and
                ' overspending goes above 100, e.g. 2500 of 2000 shows 125% used.
                Dim percent = Convert.ToDouble(totalSpent) / Convert.ToDouble(totalBudget) * 100
                BudgetProgressText = $"Budget: {percent:F0}% used"
            Else
                BudgetProgressText = "Budget: --"
            End If

            If _projectService.HasUnsavedChanges Then
                SaveStatus = "● Unsaved changes"
            Else
                SaveStatus = "✓ All changes saved"
            End If
        Else
            ProjectName = "Phantom Planner"
            TaskProgressText = String.Empty
            BudgetProgressText = String.Empty
            SaveStatus = String.Empty
        End If
    End Sub

    Private Sub OnAutoSaved()
        ' Shows a local time such as "3:07 PM" and still reports unsaved changes; the next
        ' RefreshProjectState replaces this message.
        SaveStatus = $"Recovery copy saved {DateTime.Now:h:mm tt} · Unsaved changes"
    End Sub
#End Region

#Region "Global Search"
    Private _globalSearchText As String = String.Empty
    Public Property GlobalSearchText As String
        Get
            Return _globalSearchText
        End Get
        Set(value As String)
            ' Every change to the text starts a new search immediately, and setting it back to
            ' empty clears the results.
            If SetProperty(_globalSearchText, value, NameOf(GlobalSearchText)) Then
                RunGlobalSearch()
            End If
        End Set
    End Property

    Private _searchResults As ObservableCollection(Of SearchResult)
    Public Property SearchResults As ObservableCollection(Of SearchResult)
        Get
            Return _searchResults
        End Get
        Set(value As ObservableCollection(Of SearchResult))
            SetProperty(_searchResults, value, NameOf(SearchResults))
        End Set
    End Property

    Private _isSearchOpen As Boolean
    Public Property IsSearchOpen As Boolean
        Get
            Return _isSearchOpen
        End Get
        Set(value As Boolean)
            SetProperty(_isSearchOpen, value, NameOf(IsSearchOpen))
        End Set
    End Property

    Private _navigateToSearchResultCommand As RelayCommand
    Public ReadOnly Property NavigateToSearchResultCommand As RelayCommand
        Get
            If _navigateToSearchResultCommand Is Nothing Then
                _navigateToSearchResultCommand = New RelayCommand(Sub(param) OnNavigateToSearchResult(param))
            End If
            Return _navigateToSearchResultCommand
        End Get
    End Property

    Private Sub RunGlobalSearch()
        ' With no project or only whitespace typed, the results become an empty collection and the
        ' popup closes.
        If Not _projectService.IsProjectLoaded OrElse String.IsNullOrWhiteSpace(_globalSearchText) Then
            ' A new collection is assigned instead of clearing the old one, so bindings get it
            ' through the SearchResults change notification.
            SearchResults = New ObservableCollection(Of SearchResult)()
            IsSearchOpen = False
            Return
        End If

        Dim results = SearchHelper.Search(_globalSearchText, _projectService.CurrentProject)
        ' At most the first 10 results from SearchHelper are shown, in the order it returns them;
        ' the popup opens only if there is at least one.
        SearchResults = New ObservableCollection(Of SearchResult)(results.Take(10))
        IsSearchOpen = SearchResults.Count > 0
    End Sub

    Private Sub OnNavigateToSearchResult(param As Object)
        ' Any parameter that is not a SearchResult is ignored and leaves the popup as it is.
        Dim result = TryCast(param, SearchResult)
        If result Is Nothing Then Return

        ' Person, asset and note results go through the licence gate, so a declined licence dialog
        ' skips navigation. Task and milestone results navigate directly, and every branch passes
        ' the result Id to the target screen.
        Select Case result.EntityType
            Case SearchEntityType.Task : _navigationService.NavigateTo(Of TaskListViewModel)(result.Id)
            Case SearchEntityType.Person : NavigateGated(Of PeopleListViewModel)(result.Id)
            Case SearchEntityType.Asset : NavigateGated(Of AssetListViewModel)(result.Id)
            Case SearchEntityType.Note : NavigateGated(Of NotesViewModel)(result.Id)
            Case SearchEntityType.Milestone : _navigationService.NavigateTo(Of TimelineViewModel)(result.Id)
        End Select

        IsSearchOpen = False
        ' Clearing the text re-runs RunGlobalSearch through the setter, which empties the results.
        ' The popup closes even when gated navigation was refused.
        GlobalSearchText = String.Empty
    End Sub
#End Region
End Class
End Namespace
