' Keeps window geometry and a recent-projects list in one SettingsData instance, exposed through
' pass-through properties, and moves that instance to and from a JSON file in the user's roaming
' application-data folder. LoadSettings replaces the instance only with a validated deserialized
' copy, and falls back to defaults when reading fails. SaveSettings serializes whatever the
' instance holds at that moment. Changes made through the properties or the recent-project methods
' stay in memory until SaveSettings is called.
Imports System.IO
Imports System.Text.Json
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Services.Interfaces

Namespace Services
''' <summary>
''' Persists user settings to %AppData%\PhantomPlanner\settings.json.
''' </summary>
Public Class SettingsService
    Implements ISettingsService

    Private Shared ReadOnly SettingsFolder As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "PhantomPlanner")

    Private Shared ReadOnly SettingsFilePath As String = Path.Combine(
        SettingsFolder, "settings.json")

    ''' <summary>
    ''' Property names are written and read in camelCase, and null-valued properties are left out of
    ''' the file.
    ''' </summary>
    Private ReadOnly _options As New JsonSerializerOptions With {
        .WriteIndented = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .DefaultIgnoreCondition = Serialization.JsonIgnoreCondition.WhenWritingNull
    }

    ''' <summary>
    ''' Internal DTO for JSON serialization.
    ''' </summary>
    Private Class SettingsData
        ''' <summary>
        ''' The initializers act as defaults: any property absent from the file keeps these values
        ''' after deserialization, and a fresh instance carries them when loading fails.
        ''' </summary>
        Public Property RecentProjects As List(Of RecentProjectEntry) = New List(Of RecentProjectEntry)
        Public Property WindowWidth As Double = 1280
        Public Property WindowHeight As Double = 720
        Public Property WindowLeft As Double = 100
        Public Property WindowTop As Double = 100
        Public Property IsWindowMaximized As Boolean = False
    End Class

    ''' <summary>
    ''' LoadSettings replaces this whole instance, so a RecentProjects list fetched before a load
    ''' still refers to the old data.
    ''' </summary>
    Private _data As New SettingsData()

    Public ReadOnly Property RecentProjects As List(Of RecentProjectEntry) Implements ISettingsService.RecentProjects
        Get
            ' Returns the live list, so callers that modify it change what SaveSettings writes.
            Return _data.RecentProjects
        End Get
    End Property

    Public Property WindowWidth As Double Implements ISettingsService.WindowWidth
        Get
            Return _data.WindowWidth
        End Get
        Set(value As Double)
            _data.WindowWidth = value
        End Set
    End Property

    Public Property WindowHeight As Double Implements ISettingsService.WindowHeight
        Get
            Return _data.WindowHeight
        End Get
        Set(value As Double)
            _data.WindowHeight = value
        End Set
    End Property

    Public Property WindowLeft As Double Implements ISettingsService.WindowLeft
        Get
            Return _data.WindowLeft
        End Get
        Set(value As Double)
            _data.WindowLeft = value
        End Set
    End Property

    Public Property WindowTop As Double Implements ISettingsService.WindowTop
        Get
            Return _data.WindowTop
        End Get
        Set(value As Double)
            _data.WindowTop = value
        End Set
    End Property

    Public Property IsWindowMaximized As Boolean Implements ISettingsService.IsWindowMaximized
        Get
            Return _data.IsWindowMaximized
        End Get
        Set(value As Boolean)
            _data.IsWindowMaximized = value
        End Set
    End Property

    ''' <summary>
    ''' Entries are matched by path ignoring case and stamped with the current local time, and the
    ''' list is kept newest first.
    ''' </summary>
    Public Sub AddRecentProject(filePath As String, projectName As String) Implements ISettingsService.AddRecentProject
        ' Remove duplicate (move to top)
        _data.RecentProjects.RemoveAll(Function(r) String.Equals(r.FilePath, filePath, StringComparison.OrdinalIgnoreCase))

        ' Insert at front
        _data.RecentProjects.Insert(0, New RecentProjectEntry With {
            .FilePath = filePath,
            .ProjectName = projectName,
            .LastOpened = DateTime.Now
        })

        ' Cap at 10
        If _data.RecentProjects.Count > 10 Then
            ' With ten entries, adding a new path makes eleven, and this removes index 10, the
            ' oldest. Re-adding an existing path removes it first, so the count stays at ten.
            _data.RecentProjects.RemoveRange(10, _data.RecentProjects.Count - 10)
        End If
    End Sub

    Public Sub RemoveRecentProject(filePath As String) Implements ISettingsService.RemoveRecentProject
        _data.RecentProjects.RemoveAll(Function(r) String.Equals(r.FilePath, filePath, StringComparison.OrdinalIgnoreCase))
    End Sub

    ''' <summary>
    ''' A missing file leaves the current data untouched. A file holding JSON null deserializes to
    ''' Nothing and is ignored in the same way.
    ''' </summary>
    Public Sub LoadSettings() Implements ISettingsService.LoadSettings
        Try
            If File.Exists(SettingsFilePath) Then
                Dim json As String = File.ReadAllText(SettingsFilePath)
                Dim loaded = JsonSerializer.Deserialize(Of SettingsData)(json, _options)
                If loaded IsNot Nothing Then
                    ' Ensure lists are never null
                    loaded.RecentProjects = If(loaded.RecentProjects, New List(Of RecentProjectEntry))
                    ' Entries without a usable path are dropped on load, so later case-insensitive
                    ' matching does not meet a null or blank path.
                    loaded.RecentProjects.RemoveAll(Function(entry) entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.FilePath))
                    ' Clamp window dimensions in case of corruption
                    If Not Double.IsFinite(loaded.WindowWidth) OrElse loaded.WindowWidth <= 0 Then loaded.WindowWidth = 1280
                    If Not Double.IsFinite(loaded.WindowHeight) OrElse loaded.WindowHeight <= 0 Then loaded.WindowHeight = 720
                    ' Position values only need to be finite; negative coordinates are kept as
                    ' stored.
                    If Not Double.IsFinite(loaded.WindowLeft) Then loaded.WindowLeft = 100
                    If Not Double.IsFinite(loaded.WindowTop) Then loaded.WindowTop = 100
                    _data = loaded
                End If
            End If
        Catch ex As Exception
            ' Corrupted settings, start fresh
            _data = New SettingsData()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the folder on first save. Any failure, whether from creating the folder, serializing
    ''' or writing, is swallowed: the in-memory settings stay as they are and the caller gets no
    ''' error.
    ''' </summary>
    Public Sub SaveSettings() Implements ISettingsService.SaveSettings
        Try
            If Not Directory.Exists(SettingsFolder) Then
                Directory.CreateDirectory(SettingsFolder)
            End If
            Dim json As String = JsonSerializer.Serialize(_data, _options)
            AtomicFile.WriteAllText(SettingsFilePath, json)
        Catch ex As Exception
            ' Non-critical
        End Try
    End Sub
End Class
End Namespace
