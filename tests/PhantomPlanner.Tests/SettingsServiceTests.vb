Imports Phantom_Planner.Services
Imports Xunit

Public Class SettingsServiceTests

    <Fact>
    Public Sub RecentProjectsAndWindowBoundsSurviveSaveAndLoad()
        Dim settings As New SettingsService()
        settings.AddRecentProject("/tmp/a.phantom", "A")
        settings.AddRecentProject("/tmp/b.phantom", "B")
        settings.AddRecentProject("/tmp/c.phantom", "C")
        ' The path differs from the first entry only in case, so it replaces that entry under the
        ' new name and moves to the front. With b removed, the list reads A again, then C, newest
        ' first.
        settings.AddRecentProject("/TMP/A.phantom", "A again")
        settings.RemoveRecentProject("/tmp/b.phantom")
        settings.WindowWidth = 1500
        settings.WindowHeight = 900
        ' Negative window coordinates must survive the save and load unchanged.
        settings.WindowLeft = -20
        settings.WindowTop = 40
        settings.IsWindowMaximized = True
        settings.SaveSettings()

        ' A separate instance loads what SaveSettings wrote, so the values are read back from
        ' storage and not from memory.
        Dim reloaded As New SettingsService()
        reloaded.LoadSettings()

        Assert.Equal({"A again", "C"}, reloaded.RecentProjects.Select(Function(r) r.ProjectName))
        Assert.Equal(1500, reloaded.WindowWidth)
        Assert.Equal(900, reloaded.WindowHeight)
        Assert.Equal(-20, reloaded.WindowLeft)
        Assert.Equal(40, reloaded.WindowTop)
        Assert.True(reloaded.IsWindowMaximized)
    End Sub
End Class
