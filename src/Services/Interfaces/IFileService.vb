Imports Phantom_Planner.Models

Namespace Services.Interfaces
''' <summary>
''' Stores projects as JSON and runs autosave. The recovery methods take the main project file path,
''' not the path of the autosave file.
''' </summary>
Public Interface IFileService

    ''' <summary>Serializes the project into a JSON string.</summary>
    Function SerializeProject(project As Project) As String

    ''' <summary>Deserializes a JSON string back into a Project.</summary>
    Function DeserializeProject(json As String) As Project

    ''' <summary>Saves a project to the specified file path.</summary>
    Sub SaveToFile(filePath As String, project As Project)

    ''' <summary>Loads a project from the specified file path.</summary>
    Function LoadFromFile(filePath As String) As Project

    ''' <summary>Starts auto-saving the project on a background timer.</summary>
    Sub StartAutoSave(project As Project, filePath As String, intervalMinutes As Integer)

    ''' <summary>Stops the auto-save timer.</summary>
    Sub StopAutoSave()

    ''' <summary>
    ''' True between StartAutoSave and StopAutoSave.
    ''' </summary>
    ReadOnly Property IsAutoSaveRunning As Boolean

    ''' <summary>Fired when auto-save completes successfully.</summary>
    Event AutoSaved As EventHandler

    ''' <summary>Checks if an auto-save recovery file exists for the given project file path.</summary>
    Function CheckForAutoSaveRecovery(filePath As String) As Boolean

    ''' <summary>Recovers a project from the auto-save file.</summary>
    Function RecoverAutoSave(filePath As String) As Project

End Interface
End Namespace
