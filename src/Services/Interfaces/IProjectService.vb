Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services

Namespace Services.Interfaces
''' <summary>
''' Holds one current project at a time, together with its file path, unsaved-changes state and undo
''' history.
''' </summary>
Public Interface IProjectService

    ReadOnly Property CurrentProject As Project
    ''' <summary>
    ''' Check this before using CurrentProject.
    ''' </summary>
    ReadOnly Property IsProjectLoaded As Boolean
    ''' <summary>
    ''' MarkDirty sets this. Callers consult it before closing or replacing the project so they can
    ''' offer a save prompt.
    ''' </summary>
    ReadOnly Property HasUnsavedChanges As Boolean
    ''' <summary>
    ''' SaveProject writes to this path. SaveProjectAs takes a new one.
    ''' </summary>
    Property CurrentFilePath As String

    ''' <summary>Creates a new project from a template with the given settings.</summary>
    Sub CreateProject(template As ProjectTemplate, name As String, startDate As Date, endDate As Date)

    ''' <summary>Loads an existing project from a file path.</summary>
    Sub LoadProject(filePath As String)

    ''' <summary>Loads an already created project as the current project.</summary>
    Sub LoadNewProject(project As Project)

    ''' <summary>Saves the current project to its current file path.</summary>
    Sub SaveProject()

    ''' <summary>Saves the current project to a new file path.</summary>
    Sub SaveProjectAs(filePath As String)

    ''' <summary>Closes the current project.</summary>
    Sub CloseProject()

    ''' <summary>Marks the project as having unsaved changes.</summary>
    Sub MarkDirty()

    ''' <summary>
    ''' Undo and redo history for the current project, exposed as the concrete UndoRedoService type.
    ''' </summary>
    ReadOnly Property History As UndoRedoService

    ''' <summary>Fired when a project is loaded.</summary>
    Event ProjectLoaded As EventHandler

    ''' <summary>Fired when a project is saved.</summary>
    Event ProjectSaved As EventHandler

    ''' <summary>Fired when a project is closed.</summary>
    Event ProjectClosed As EventHandler

    ''' <summary>Fired when the project is modified.</summary>
    Event ProjectModified As EventHandler

    ''' <summary>Fired when an auto-save completes.</summary>
    Event AutoSaved As EventHandler

    ''' <summary>Flushes any pending change notifications so ProjectModified fires immediately.</summary>
    Sub FlushPendingChanges()

    ''' <summary>Gets whether an auto-save recovery file is available.</summary>
    ReadOnly Property IsRecoveryAvailable As Boolean

    ''' <summary>Recovers the project from the auto-save file.</summary>
    Sub RecoverFromAutoSave()

    ''' <summary>Discards the auto-save recovery and deletes the recovery file.</summary>
    Sub DiscardAutoSave()

End Interface
End Namespace
