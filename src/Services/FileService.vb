Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Threading

Namespace Services

    ''' <summary>
    ''' Handles serialization/deserialization of projects.
    ''' The project file wraps the project data in a versioned JSON envelope.
    ''' </summary>
    Public Class FileService
        Implements IFileService

        Private ReadOnly _serializerOptions As JsonSerializerOptions

        ' Auto-save state
        Private _autoSaveTimer As DispatcherTimer
        Private _autoSaveProject As Project
        Private _autoSaveFilePath As String

        ' The content and path of the last successful save or load, so
        ' auto-save can skip unchanged content.
        Private _savedJson As String
        Private _savedFilePath As String

        Public Sub New()
            ' These options define the file format. Camel-case names and omitted nulls mean that
            ' renaming a property or changing the policy changes what existing files read back as.
            ' Omitted values load as defaults.
            _serializerOptions = New JsonSerializerOptions With {
                .WriteIndented = True,
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
                .DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull
            }
            ' Enums are written as camel-case strings. The True argument also accepts integer enum
            ' values when reading.
            _serializerOptions.Converters.Add(New JsonStringEnumConverter(JsonNamingPolicy.CamelCase, True))
        End Sub

        Public Function SerializeProject(project As Project) As String Implements IFileService.SerializeProject
            ' The version written here must match the check in DeserializeProject, or newly saved
            ' files can't be reopened.
            Dim wrapper As New ProjectFileWrapper With {
                .SchemaVersion = "1.0",
                .Project = project
            }

            Return JsonSerializer.Serialize(wrapper, _serializerOptions)
        End Function

        Public Function DeserializeProject(json As String) As Project Implements IFileService.DeserializeProject
            Dim wrapper As ProjectFileWrapper = JsonSerializer.Deserialize(Of ProjectFileWrapper)(json, _serializerOptions)

            If wrapper Is Nothing OrElse wrapper.Project Is Nothing Then
                Throw New InvalidOperationException("Invalid project file format.")
            End If

            ' This is an exact string match. Any other value is rejected, including a missing
            ' version, which compares as an empty string.
            If wrapper.SchemaVersion <> "1.0" Then
                Throw New InvalidOperationException("Unsupported project file version. Please open it with a compatible version of Phantom Planner.")
            End If

            ' Normalize runs on every load path, including recovery and the baseline read in
            ' StartAutoSave.
            ProjectFileValidation.Normalize(wrapper.Project)

            Return wrapper.Project
        End Function

        Public Sub SaveToFile(filePath As String, project As Project) Implements IFileService.SaveToFile
            Dim previousModified = project.ModifiedDate
            Try
                ' ModifiedDate is set before serializing so the written file carries the save
                ' time.
                project.ModifiedDate = Date.Now
                Dim json = SerializeProject(project)
                ' Write the project file atomically so a crash mid-write can't
                ' leave a corrupt project file on disk.
                AtomicFile.WriteAllText(filePath, json)
                ' The baseline is updated only after the write succeeds. After a failed save,
                ' auto-save keeps comparing against the previous content.
                _savedJson = json
                _savedFilePath = Path.GetFullPath(filePath)
            Catch
                ' On failure the file on disk is unchanged, so the in-memory
                ' ModifiedDate is rolled back too.
                project.ModifiedDate = previousModified
                Throw
            End Try

            ' The project is safely saved - the auto-save file (if any) is now
            ' a stale snapshot that would be offered as recovery on the next
            ' open, so discard it.
            Dim autoSavePath = filePath & ".autosave"
            ' Failing to delete the snapshot only logs a warning, because the save itself has
            ' already succeeded.
            Try
                If File.Exists(autoSavePath) Then File.Delete(autoSavePath)
            Catch ex As IOException
                Trace.TraceWarning(ex.Message)
            Catch ex As UnauthorizedAccessException
                Trace.TraceWarning(ex.Message)
            End Try
        End Sub

        Public Function LoadFromFile(filePath As String) As Project Implements IFileService.LoadFromFile
            If Not File.Exists(filePath) Then
                Throw New FileNotFoundException("Project file not found.", filePath)
            End If

            Dim json = File.ReadAllText(filePath)
            Dim project = DeserializeProject(json)

            ' The baseline is the re-serialized project, not the raw file text. Formatting
            ' differences or changes from Normalize then don't count as edits on the first
            ' auto-save tick.
            _savedJson = SerializeProject(project)
            _savedFilePath = Path.GetFullPath(filePath)

            Return project
        End Function

        Public Sub StartAutoSave(project As Project, filePath As String, intervalMinutes As Integer) Implements IFileService.StartAutoSave
            ' Intervals below one minute, including 0 and negatives, become one minute. For
            ' example, 0 gives 1 minute and 5 gives 5 minutes.
            Dim newInterval = TimeSpan.FromMinutes(Math.Max(1, intervalMinutes))

            ' Leave a running timer alone when project, path and interval are
            ' unchanged: restarting it would reset its countdown.
            If _autoSaveTimer IsNot Nothing AndAlso
               ReferenceEquals(_autoSaveProject, project) AndAlso _autoSaveFilePath = filePath AndAlso
               _autoSaveTimer.Interval = newInterval Then
                Return
            End If

            ' StopAutoSave clears the project and path, so they are reassigned below.
            StopAutoSave()

            ' When the target path has changed, capture its current on-disk
            ' content as the baseline to compare auto-saves against.
            If Not String.Equals(_savedFilePath, Path.GetFullPath(filePath), StringComparison.OrdinalIgnoreCase) Then
                ' DeserializeProject throws on an invalid or unsupported file. That happens after
                ' StopAutoSave, so no timer is running afterwards.
                _savedJson = If(File.Exists(filePath),
                                SerializeProject(DeserializeProject(File.ReadAllText(filePath))),
                                Nothing)
                _savedFilePath = Path.GetFullPath(filePath)
            End If

            _autoSaveProject = project
            _autoSaveFilePath = filePath
            _autoSaveTimer = New DispatcherTimer With {
                .Interval = newInterval
            }
            ' This is paired with RemoveHandler in StopAutoSave.
            AddHandler _autoSaveTimer.Tick, AddressOf OnAutoSaveTick
            _autoSaveTimer.Start()
        End Sub

        Public Sub StopAutoSave() Implements IFileService.StopAutoSave
            If _autoSaveTimer IsNot Nothing Then
                _autoSaveTimer.Stop()
                RemoveHandler _autoSaveTimer.Tick, AddressOf OnAutoSaveTick
                _autoSaveTimer = Nothing
            End If
            _autoSaveProject = Nothing
            _autoSaveFilePath = Nothing
        End Sub

        Public ReadOnly Property IsAutoSaveRunning As Boolean Implements IFileService.IsAutoSaveRunning
            Get
                Return _autoSaveTimer IsNot Nothing
            End Get
        End Property

        Public Function CheckForAutoSaveRecovery(filePath As String) As Boolean Implements IFileService.CheckForAutoSaveRecovery
            Dim autoSavePath = filePath & ".autosave"
            If Not File.Exists(autoSavePath) Then Return False

            Dim projectInfo = New FileInfo(filePath)
            Dim autoSaveInfo = New FileInfo(autoSavePath)

            ' Recovery is offered only when the snapshot is newer than the project file. A missing
            ' project file reports the earliest file time, so any snapshot counts as newer.
            Return autoSaveInfo.LastWriteTime > projectInfo.LastWriteTime
        End Function

        Public Function RecoverAutoSave(filePath As String) As Project Implements IFileService.RecoverAutoSave
            Dim autoSavePath = filePath & ".autosave"
            If Not File.Exists(autoSavePath) Then
                Throw New FileNotFoundException("Auto-save file not found.", autoSavePath)
            End If

            Dim json = File.ReadAllText(autoSavePath)
            ' The snapshot is validated and normalized like a project file. It is not deleted
            ' here, and the baseline is not updated.
            Return DeserializeProject(json)
        End Function

        Public Event AutoSaved As EventHandler Implements IFileService.AutoSaved

        Private Sub OnAutoSaveTick(sender As Object, e As EventArgs)
            ' Nothing is done when no project or path is set.
            If _autoSaveProject Is Nothing OrElse String.IsNullOrEmpty(_autoSaveFilePath) Then Return

            Try
                ' ModifiedDate is not touched, so the snapshot keeps the time of the last real
                ' save.
                Dim json = SerializeProject(_autoSaveProject)
                Dim autoSavePath = _autoSaveFilePath & ".autosave"

                ' Nothing has changed since the last successful save or load.
                If json = _savedJson Then
                    ' Nothing to snapshot: delete any leftover snapshot so
                    ' recovery doesn't offer outdated work.
                    If File.Exists(autoSavePath) Then File.Delete(autoSavePath)
                    Return
                End If

                ' The baseline is not updated here. Each tick compares against the last real save
                ' or load, not the last snapshot.
                AtomicFile.WriteAllText(autoSavePath, json)
                ' Raised on the dispatcher thread that created the timer.
                RaiseEvent AutoSaved(Me, EventArgs.Empty)
            Catch ex As Exception
                ' Auto-save failures are silent - will retry on next tick.
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' The on-disk envelope. It keeps the schema version beside the project data so the version can
    ''' be checked on load.
    ''' </summary>
    Friend Class ProjectFileWrapper
        Public Property SchemaVersion As String
        Public Property Project As Project
    End Class

End Namespace
