Imports System.IO
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services
Imports Xunit

Public Class FileServiceTests

    Private Shared Function SampleProject() As Project
        Dim project As New Project With {.Name = "Night Shift"}
        Dim person As New Person With {.FirstName = "Ann", .LastName = "Lee"}
        project.People.Add(person)
        Dim task As New TaskItem With {.Title = "Build prototype"}
        task.AssigneeIds.Add(person.Id)
        project.Tasks.Add(task)
        Dim category As New BudgetCategory With {.Name = "Art", .PlannedAmount = 500D}
        category.Expenses.Add(New Expense With {.Description = "Brushes", .Amount = 42.5D})
        project.BudgetCategories.Add(category)
        project.Milestones.Add(New Milestone With {.Name = "Alpha", .TargetDate = #2027-03-01#})
        Return project
    End Function

    <Fact>
    Public Sub SavedProjectOpensWithItsTasksPeopleBudgetAndMilestones()
        Using folder As New TestFolder()
            Dim path = folder.PathOf("night.phantom")
            Dim original = SampleProject()
            Dim saver As New FileService()
            saver.SaveToFile(path, original)

            Dim loaded = New FileService().LoadFromFile(path)

            Assert.Equal("Night Shift", loaded.Name)
            Assert.Equal("Build prototype", Assert.Single(loaded.Tasks).Title)
            Assert.Equal(original.People(0).Id, Assert.Single(Assert.Single(loaded.Tasks).AssigneeIds))
            Assert.Equal("Ann", Assert.Single(loaded.People).FirstName)
            Dim category = Assert.Single(loaded.BudgetCategories)
            Assert.Equal(500D, category.PlannedAmount)
            Assert.Equal(42.5D, Assert.Single(category.Expenses).Amount)
            Assert.Equal(#2027-03-01#, Assert.Single(loaded.Milestones).TargetDate)
        End Using
    End Sub

    <Fact>
    Public Sub FileOfAnotherSchemaVersionIsRefused()
        Using folder As New TestFolder()
            Dim path = folder.PathOf("old.phantom")
            Dim service As New FileService()
            ' The replacement matches only when the serializer writes the key as "schemaVersion":
            ' "1.0" with a space after the colon. With any other formatting the file stays at the
            ' current version and no exception is thrown.
            File.WriteAllText(path, service.SerializeProject(SampleProject()).Replace("""schemaVersion"": ""1.0""", """schemaVersion"": ""2.0"""))

            Dim ex = Assert.Throws(Of InvalidOperationException)(Function() service.LoadFromFile(path))
            Assert.Contains("Unsupported project file version", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub NewerAutoSaveIsOfferedAndRecoveredButAnOlderOneIsNot()
        Using folder As New TestFolder()
            Dim path = folder.PathOf("night.phantom")
            Dim service As New FileService()
            service.SaveToFile(path, SampleProject())
            Dim edited = SampleProject()
            edited.Name = "Night Shift (edited)"
            File.WriteAllText(path & ".autosave", service.SerializeProject(edited))

            ' The autosave is dated one minute after the saved file, so it counts as newer and is
            ' offered. Its content, with the edited name, is what recovery is expected to return.
            File.SetLastWriteTime(path & ".autosave", File.GetLastWriteTime(path).AddMinutes(1))
            Assert.True(service.CheckForAutoSaveRecovery(path))
            Assert.Equal("Night Shift (edited)", service.RecoverAutoSave(path).Name)

            ' Dated one minute before the saved file, the same autosave is expected not to be
            ' offered.
            File.SetLastWriteTime(path & ".autosave", File.GetLastWriteTime(path).AddMinutes(-1))
            Assert.False(service.CheckForAutoSaveRecovery(path))
        End Using
    End Sub

    <Fact>
    Public Sub LoadingFillsMissingListsAndRefusesUnknownValues()
        Using folder As New TestFolder()
            Dim service As New FileService()
            Dim path = folder.PathOf("night.phantom")
            Dim json = service.SerializeProject(SampleProject())
            ' The people list becomes null and its original array moves under an unknown "unused"
            ' key. The load is therefore expected to ignore that key and give back an empty People
            ' list rather than null.
            File.WriteAllText(path, json.Replace("""people"": [", """people"": null, ""unused"": ["))
            Assert.Empty(service.LoadFromFile(path).People)

            ' A number where the status text is expected is expected to be refused with
            ' InvalidDataException, not read as some status.
            File.WriteAllText(path, json.Replace("""status"": ""backlog""", """status"": 42"))
            Assert.Throws(Of InvalidDataException)(Function() service.LoadFromFile(path))
        End Using
    End Sub

    ''' <summary>
    ''' The list is get-only and holds a Nothing entry, so Normalize has to look inside lists
    ''' reached through read-only properties and reject empty items there.
    ''' </summary>
    Private Class NotifyingHolder
        Inherits ObservableObject
        Public ReadOnly Property Names As New List(Of String) From {"Ann", Nothing}
    End Class

    <Fact>
    Public Sub AnEmptyEntryInAGetOnlyListIsRefused()
        Assert.Throws(Of InvalidDataException)(Sub() ProjectFileValidation.Normalize(New NotifyingHolder()))
    End Sub
End Class
