Imports System.IO
Imports System.Windows.Threading
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Commands
Imports Phantom_Planner.Services.Interfaces

Namespace Services
    ''' <summary>
    ''' Holds the open project and its file path, saves and loads it through the file service, keeps
    ''' autosave in step with the project's settings, and records edits as undo steps. Every change
    ''' that the tracker sees or a view model reports through MarkDirty is pending until a short
    ''' quiet interval has passed (or FlushPendingChanges runs); then, if the project's JSON
    ''' differs from the last committed JSON, one snapshot step goes into the history.
    ''' </summary>
    Public Class ProjectService
        Implements IProjectService

        ''' <summary>The quiet interval after which a pending edit becomes one undo step.</summary>
        Private Shared ReadOnly CommitDelay As TimeSpan = TimeSpan.FromMilliseconds(500)

        Private ReadOnly _fileService As IFileService
        Private ReadOnly _templateService As New TemplateService()
        Private _project As Project
        Private _filePath As String = String.Empty
        Private _tracker As ProjectChangeTracker
        Private _committedJson As String
        Private _hasUnsavedChanges As Boolean
        Private _isPending As Boolean
        Private _isSaving As Boolean
        Private _commitTimer As DispatcherTimer

        Public Sub New(fileService As IFileService)
            _fileService = fileService
            AddHandler _fileService.AutoSaved, Sub(s, e) RaiseEvent AutoSaved(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property History As New UndoRedoService() Implements IProjectService.History

        Public ReadOnly Property CurrentProject As Project Implements IProjectService.CurrentProject
            Get
                Return _project
            End Get
        End Property

        Public ReadOnly Property IsProjectLoaded As Boolean Implements IProjectService.IsProjectLoaded
            Get
                Return _project IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HasUnsavedChanges As Boolean Implements IProjectService.HasUnsavedChanges
            Get
                Return _hasUnsavedChanges
            End Get
        End Property

        Public Property CurrentFilePath As String Implements IProjectService.CurrentFilePath
            Get
                Return _filePath
            End Get
            Set(value As String)
                _filePath = value
            End Set
        End Property

        Public Event ProjectLoaded As EventHandler Implements IProjectService.ProjectLoaded
        Public Event ProjectSaved As EventHandler Implements IProjectService.ProjectSaved
        Public Event ProjectClosed As EventHandler Implements IProjectService.ProjectClosed
        Public Event ProjectModified As EventHandler Implements IProjectService.ProjectModified
        Public Event AutoSaved As EventHandler Implements IProjectService.AutoSaved

        Public Sub CreateProject(template As ProjectTemplate, name As String, startDate As Date, endDate As Date) Implements IProjectService.CreateProject
            Dim project As New Project With {
                .Name = name,
                .Template = template,
                .StartDate = startDate,
                .EndDate = endDate
            }
            For Each phase In _templateService.GetDefaultPhases(template)
                project.Phases.Add(phase)
            Next
            For Each department In _templateService.GetDefaultDepartments(template)
                project.Settings.Departments.Add(department)
            Next
            For Each category In _templateService.GetDefaultBudgetCategories(template)
                project.BudgetCategories.Add(category)
            Next
            LoadNewProject(project)
        End Sub

        ''' <summary>
        ''' The file is read before anything changes, so a file that can't be read or is refused
        ''' throws and leaves the open project as it was.
        ''' </summary>
        Public Sub LoadProject(filePath As String) Implements IProjectService.LoadProject
            Dim project = _fileService.LoadFromFile(filePath)
            Open(project, filePath)
            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' A project with no file yet: no path, so no autosave until it is saved, and unsaved until
        ''' then.
        ''' </summary>
        Public Sub LoadNewProject(project As Project) Implements IProjectService.LoadNewProject
            Open(project, String.Empty)
            _hasUnsavedChanges = True
            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
        End Sub

        Public Sub SaveProject() Implements IProjectService.SaveProject
            SaveTo(_filePath)
        End Sub

        Public Sub SaveProjectAs(filePath As String) Implements IProjectService.SaveProjectAs
            SaveTo(filePath)
        End Sub

        Private Sub SaveTo(filePath As String)
            FlushPendingChanges()
            ' SaveToFile stamps ModifiedDate; that change is the save's own and is not an edit.
            _isSaving = True
            Try
                _fileService.SaveToFile(filePath, _project)
            Finally
                _isSaving = False
            End Try
            _filePath = filePath
            _committedJson = _fileService.SerializeProject(_project)
            _hasUnsavedChanges = False
            ApplyAutoSave()
            RaiseEvent ProjectSaved(Me, EventArgs.Empty)
        End Sub

        Public Sub CloseProject() Implements IProjectService.CloseProject
            _fileService.StopAutoSave()
            StopTracking()
            History.Clear()
            _project = Nothing
            _filePath = String.Empty
            _committedJson = Nothing
            _hasUnsavedChanges = False
            RaiseEvent ProjectClosed(Me, EventArgs.Empty)
        End Sub

        Public Sub MarkDirty() Implements IProjectService.MarkDirty
            If _project Is Nothing Then Return
            _hasUnsavedChanges = True
            _isPending = True
            ' An edit may have changed the autosave settings.
            ApplyAutoSave()
            If _commitTimer Is Nothing Then
                _commitTimer = New DispatcherTimer With {.Interval = CommitDelay}
                AddHandler _commitTimer.Tick, Sub(s, e) FlushPendingChanges()
            End If
            _commitTimer.Stop()
            _commitTimer.Start()
        End Sub

        Public Sub FlushPendingChanges() Implements IProjectService.FlushPendingChanges
            _commitTimer?.Stop()
            If Not _isPending OrElse _project Is Nothing Then Return
            _isPending = False

            Dim json = _fileService.SerializeProject(_project)
            ' An edit that was undone by hand adds no step, but the status still follows
            ' HasUnsavedChanges.
            If json = _committedJson Then
                RaiseEvent ProjectModified(Me, EventArgs.Empty)
                Return
            End If
            Dim before = _committedJson
            _committedJson = json
            History.RecordExecutedCommand(New ProjectSnapshotCommand(before, json, AddressOf Restore))
            RaiseEvent ProjectModified(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property IsRecoveryAvailable As Boolean Implements IProjectService.IsRecoveryAvailable
            Get
                Return _project IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_filePath) AndAlso
                       _fileService.CheckForAutoSaveRecovery(_filePath)
            End Get
        End Property

        Public Sub RecoverFromAutoSave() Implements IProjectService.RecoverFromAutoSave
            Dim project = _fileService.RecoverAutoSave(_filePath)
            Open(project, _filePath)
            ' The recovered work is not in the project file yet.
            _hasUnsavedChanges = True
            RaiseEvent ProjectLoaded(Me, EventArgs.Empty)
        End Sub

        Public Sub DiscardAutoSave() Implements IProjectService.DiscardAutoSave
            If String.IsNullOrWhiteSpace(_filePath) Then Return
            Dim autoSavePath = _filePath & ".autosave"
            If File.Exists(autoSavePath) Then File.Delete(autoSavePath)
        End Sub

        ''' <summary>Makes the project current as it stands, with a cleared history.</summary>
        Private Sub Open(project As Project, filePath As String)
            StopTracking()
            _project = project
            _filePath = filePath
            History.Clear()
            _committedJson = _fileService.SerializeProject(project)
            _hasUnsavedChanges = False
            _tracker = New ProjectChangeTracker(project, AddressOf OnProjectChanged)
            ApplyAutoSave()
        End Sub

        ''' <summary>
        ''' Undo and redo: the project read from the snapshot becomes current, with no new history
        ''' entry, and still counts as unsaved.
        ''' </summary>
        Private Sub Restore(json As String)
            StopTracking()
            _project = _fileService.DeserializeProject(json)
            _committedJson = _fileService.SerializeProject(_project)
            _hasUnsavedChanges = True
            _tracker = New ProjectChangeTracker(_project, AddressOf OnProjectChanged)
            ApplyAutoSave()
            RaiseEvent ProjectModified(Me, EventArgs.Empty)
        End Sub

        Private Sub OnProjectChanged()
            If Not _isSaving Then MarkDirty()
        End Sub

        Private Sub StopTracking()
            _commitTimer?.Stop()
            _isPending = False
            _tracker?.Dispose()
            _tracker = Nothing
        End Sub

        ''' <summary>Autosave runs while the project has a path and its settings enable it.</summary>
        Private Sub ApplyAutoSave()
            If _project IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_filePath) AndAlso
               _project.Settings.IsAutoSaveEnabled Then
                _fileService.StartAutoSave(_project, _filePath, _project.Settings.AutoSaveIntervalMinutes)
            Else
                _fileService.StopAutoSave()
            End If
        End Sub
    End Class
End Namespace
