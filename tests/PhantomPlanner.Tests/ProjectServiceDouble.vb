Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports Phantom_Planner.Services.Interfaces

''' <summary>
''' A test double of IProjectService that holds one project; the real ProjectService needs the WPF
''' runtime for its history.
''' </summary>
Public Class ProjectServiceDouble
    Implements IProjectService

    ''' <summary>
    ''' The project passed here stays current for the life of the double, because no member replaces
    ''' it.
    ''' </summary>
    Public Sub New(project As Project)
        CurrentProject = project
    End Sub

    Public ReadOnly Property CurrentProject As Project Implements IProjectService.CurrentProject
    ''' <summary>
    ''' Each double owns a separate UndoRedoService, so undo history is not shared between tests.
    ''' </summary>
    Public ReadOnly Property History As New UndoRedoService() Implements IProjectService.History
    Public Property CurrentFilePath As String = String.Empty Implements IProjectService.CurrentFilePath
    ''' <summary>
    ''' Tests can read DirtyCount to see how many times MarkDirty was called, or set it to clear the
    ''' dirty state.
    ''' </summary>
    Public Property DirtyCount As Integer

    Public ReadOnly Property IsProjectLoaded As Boolean Implements IProjectService.IsProjectLoaded
        Get
            ' A double built with Nothing reports that no project is loaded.
            Return CurrentProject IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasUnsavedChanges As Boolean Implements IProjectService.HasUnsavedChanges
        Get
            ' One or more MarkDirty calls count as unsaved changes; for example, two calls give a
            ' DirtyCount of 2 and True.
            Return DirtyCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Nothing ever assigns this property, so it always reads False.
    ''' </summary>
    Public ReadOnly Property IsRecoveryAvailable As Boolean Implements IProjectService.IsRecoveryAvailable

    ''' <summary>
    ''' Of these five events, the double raises only ProjectModified, and only through
    ''' RaiseProjectModified.
    ''' </summary>
    Public Event ProjectLoaded As EventHandler Implements IProjectService.ProjectLoaded
    Public Event ProjectSaved As EventHandler Implements IProjectService.ProjectSaved
    Public Event ProjectClosed As EventHandler Implements IProjectService.ProjectClosed
    Public Event ProjectModified As EventHandler Implements IProjectService.ProjectModified
    Public Event AutoSaved As EventHandler Implements IProjectService.AutoSaved

    ''' <summary>
    ''' Lets a test imitate an edit notification, so that subscribers such as the shell refresh what
    ''' they show.
    ''' </summary>
    Public Sub RaiseProjectModified()
        RaiseEvent ProjectModified(Me, EventArgs.Empty)
    End Sub

    Public Sub MarkDirty() Implements IProjectService.MarkDirty
        DirtyCount += 1
    End Sub

    Public Sub CreateProject(template As ProjectTemplate, name As String, startDate As Date, endDate As Date) Implements IProjectService.CreateProject
        ' Members the tests do not use throw NotSupportedException, so an unexpected call shows up
        ' as an exception.
        Throw New NotSupportedException()
    End Sub

    Public Sub LoadProject(filePath As String) Implements IProjectService.LoadProject
        Throw New NotSupportedException()
    End Sub

    Public Sub LoadNewProject(project As Project) Implements IProjectService.LoadNewProject
        Throw New NotSupportedException()
    End Sub

    Public Sub SaveProject() Implements IProjectService.SaveProject
        Throw New NotSupportedException()
    End Sub

    Public Sub SaveProjectAs(filePath As String) Implements IProjectService.SaveProjectAs
        Throw New NotSupportedException()
    End Sub

    Public Sub CloseProject() Implements IProjectService.CloseProject
        Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Flushing is a no-op here rather than a throw, so code that calls FlushPendingChanges keeps
    ''' working against the double.
    ''' </summary>
    Public Sub FlushPendingChanges() Implements IProjectService.FlushPendingChanges
    End Sub

    Public Sub RecoverFromAutoSave() Implements IProjectService.RecoverFromAutoSave
        Throw New NotSupportedException()
    End Sub

    Public Sub DiscardAutoSave() Implements IProjectService.DiscardAutoSave
        Throw New NotSupportedException()
    End Sub
End Class
