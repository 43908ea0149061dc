Imports System.IO
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services
Imports Xunit

Public Class ProjectServiceTests

    <Fact>
    Public Sub OpeningARefusedFileLeavesTheServiceAsItWasAndSaysWhy()
        Using folder As New TestFolder()
            Dim files As New FileService()
            Dim path = folder.PathOf("future.phantom")
            ' Serialises a real project and then changes its schema version from 1.0 to 9.0, so
            ' the file is well formed but has a version the loader refuses. The Replace depends on
            ' the serialiser writing exactly one space after the colon.
            File.WriteAllText(path, files.SerializeProject(New Project With {.Name = "Future"}).Replace("""schemaVersion"": ""1.0""", """schemaVersion"": ""9.0"""))
            Dim projects As New ProjectService(files)
            Dim loaded = 0
            ' Counts how often ProjectLoaded is raised; a refused file must raise it zero times.
            AddHandler projects.ProjectLoaded, Sub(s, e) loaded += 1

            Dim ex = Assert.Throws(Of InvalidOperationException)(Sub() projects.LoadProject(path))

            Assert.Contains("Unsupported project file version", ex.Message)
            ' A failed load must leave the service as it was: no project, no file path, no unsaved
            ' changes.
            Assert.False(projects.IsProjectLoaded)
            Assert.Null(projects.CurrentProject)
            Assert.Equal(String.Empty, projects.CurrentFilePath)
            Assert.False(projects.HasUnsavedChanges)
            Assert.Equal(0, loaded)
        End Using
    End Sub
End Class
