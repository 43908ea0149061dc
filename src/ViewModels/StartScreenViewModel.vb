' Shows the start screen: a list of recent projects copied from the settings service, plus
' commands to create a project through a wizard, pick a project file, or open a recent entry. Each
' successful path gives the project to the project service, either directly or through
' ProjectWorkflow.Open, and then navigates to TaskListViewModel. The recent list is filled at
' construction and refilled after a missing entry is pruned. Each refill raises the
' HasRecentProjects change so bound UI updates.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Phantom_Planner.Services
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
    Public Class StartScreenViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As IProjectService
        Private ReadOnly _dialogService As IDialogService
        Private ReadOnly _settingsService As ISettingsService
        Private ReadOnly _navigationService As INavigationService

        ''' <summary>
        ''' Refilled in place by LoadRecentProjects rather than replaced, so bindings keep the same
        ''' instance unless the setter swaps it.
        ''' </summary>
        Private _recentProjects As ObservableCollection(Of RecentProjectEntry)
        Private _selectedRecentProject As RecentProjectEntry

        Sub New(projectService As IProjectService,
                dialogService As IDialogService,
                settingsService As ISettingsService,
                navigationService As INavigationService)
            _projectService = projectService
            _dialogService = dialogService
            _settingsService = settingsService
            _navigationService = navigationService
            _recentProjects = New ObservableCollection(Of RecentProjectEntry)

            ' Runs after the settings service is assigned, since LoadRecentProjects reads from it.
            LoadRecentProjects()
        End Sub

#Region "Properties"

        Public Property RecentProjects As ObservableCollection(Of RecentProjectEntry)
            Get
                Return _recentProjects
            End Get
            Set(value As ObservableCollection(Of RecentProjectEntry))
                SetProperty(_recentProjects, value, NameOf(RecentProjects))
            End Set
        End Property

        Public Property SelectedRecentProject As RecentProjectEntry
            Get
                Return _selectedRecentProject
            End Get
            Set(value As RecentProjectEntry)
                SetProperty(_selectedRecentProject, value, NameOf(SelectedRecentProject))
            End Set
        End Property

        ''' <summary>
        ''' Computed, so it raises no notification of its own; LoadRecentProjects raises it
        ''' explicitly after refilling.
        ''' </summary>
        Public ReadOnly Property HasRecentProjects As Boolean
            Get
                Return _recentProjects IsNot Nothing AndAlso _recentProjects.Count > 0
            End Get
        End Property

#End Region

#Region "Commands"

        Private _newProjectCommand As RelayCommand
        Public ReadOnly Property NewProjectCommand As RelayCommand
            Get
                ' Created on first access and cached, so every binding gets the same command
                ' instance.
                If _newProjectCommand Is Nothing Then _newProjectCommand = New RelayCommand(Sub(param) OnNewProject())
                Return _newProjectCommand
            End Get
        End Property

        Private _openProjectCommand As RelayCommand
        Public ReadOnly Property OpenProjectCommand As RelayCommand
            Get
                If _openProjectCommand Is Nothing Then _openProjectCommand = New RelayCommand(Sub(param) OnOpenProject())
                Return _openProjectCommand
            End Get
        End Property

        Private _openRecentCommand As RelayCommand
        Public ReadOnly Property OpenRecentCommand As RelayCommand
            Get
                ' The can-execute check disables the command when no parameter is bound, such as
                ' when nothing is selected; OnOpenRecent still checks the parameter's type itself.
                If _openRecentCommand Is Nothing Then _openRecentCommand = New RelayCommand(Sub(param) OnOpenRecent(param), Function(param) param IsNot Nothing)
                Return _openRecentCommand
            End Get
        End Property

#End Region

#Region "Private Methods"

        Private Sub LoadRecentProjects()
            ' Clearing first stops entries from being duplicated when the list is reloaded after a
            ' removal.
            _recentProjects.Clear()

            For Each entry In _settingsService.RecentProjects
                _recentProjects.Add(entry)
            Next

            ' Clear and Add change Count without notifying HasRecentProjects, so the change is
            ' raised here.
            OnPropertyChanged(NameOf(HasRecentProjects))
        End Sub

        Private Sub OnNewProject()
            Dim result = _dialogService.ShowNewProjectWizard()

            ' Nothing means the wizard was cancelled, and the screen stays as it is.
            If result IsNot Nothing Then
                _projectService.LoadNewProject(result)
                _navigationService.NavigateTo(Of TaskListViewModel)()
            End If
        End Sub

        Private Sub OnOpenProject()
            ' The filter limits the dialog to .phantom files; an empty or Nothing result from a
            ' cancel is ignored below.
            Dim filePath = _dialogService.ShowOpenFileDialog("Phantom Project (*.phantom)|*.phantom")

            If Not String.IsNullOrEmpty(filePath) Then
                ' Navigation happens only when Open reports success; a failed open leaves the user
                ' on this screen.
                If ProjectWorkflow.Open(_projectService, _dialogService, _settingsService, filePath) Then
                    _navigationService.NavigateTo(Of TaskListViewModel)()
                End If
            End If
        End Sub

        Private Sub OnOpenRecent(param As Object)
            Dim entry = TryCast(param, RecentProjectEntry)

            If entry IsNot Nothing Then

                ' A missing file is not opened. It is removed from settings, the settings are
                ' saved, and the list is reloaded so the entry disappears from the UI.
                If Not File.Exists(entry.FilePath) Then
                    _dialogService.ShowMessage("File Not Found", $"The project file could not be found:{Environment.NewLine}{entry.FilePath}")
                    _settingsService.RemoveRecentProject(entry.FilePath)
                    _settingsService.SaveSettings()
                    LoadRecentProjects()
                    Return
                End If

                If ProjectWorkflow.Open(_projectService, _dialogService, _settingsService, entry.FilePath) Then
                    _navigationService.NavigateTo(Of TaskListViewModel)()
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
