' Declares the settings contract: a recent-project list with add and remove by file path, load and
' save calls, and the window's size, position and maximized flag.
Imports System.Collections.Generic
Imports Phantom_Planner.Services

Namespace Services.Interfaces
Public Interface ISettingsService

    ReadOnly Property RecentProjects As List(Of RecentProjectEntry)

    Sub AddRecentProject(filePath As String, projectName As String)
    Sub RemoveRecentProject(filePath As String)

    Sub LoadSettings()
    Sub SaveSettings()

    Property WindowWidth As Double
    Property WindowHeight As Double
    Property WindowLeft As Double
    Property WindowTop As Double
    Property IsWindowMaximized As Boolean

End Interface
End Namespace
