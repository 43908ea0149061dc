Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Xunit

Public Class SearchAndStatusTests

    <Fact>
    Public Sub GlobalSearchFindsEachKindByTextAndNothingForBlank()
        Dim project As New Project()
        Dim task As New TaskItem With {.Title = "Paint the comet"}
        Dim person As New Person With {.FirstName = "Ann", .LastName = "Lee", .Role = "Comet wrangler"}
        Dim asset As New Asset With {.Name = "comet.png"}
        Dim note As New Note With {.Title = "Ideas", .Content = "A comet in act two"}
        Dim milestone As New Milestone With {.Name = "Comet reveal"}
        project.Tasks.Add(task)
        project.People.Add(person)
        project.Assets.Add(asset)
        project.Notes.Add(note)
        project.Milestones.Add(milestone)
        project.Tasks.Add(New TaskItem With {.Title = "Unrelated"})

        ' The search ignores case, so COMET matches lowercase and capitalised text of every kind.
        Dim results = SearchHelper.Search("COMET", project)

        ' Results come in this order of kinds, one result for each matching item. The person
        ' matches on Role and the note on Content, so fields other than names and titles are
        ' searched too, while the Unrelated task is left out.
        Assert.Equal({SearchEntityType.Task, SearchEntityType.Person, SearchEntityType.Asset, SearchEntityType.Note, SearchEntityType.Milestone},
                     results.Select(Function(r) r.EntityType))
        Assert.Equal({task.Id, person.Id, asset.Id, note.Id, milestone.Id}, results.Select(Function(r) r.Id))
        ' A query of only whitespace returns nothing instead of matching every item.
        Assert.Empty(SearchHelper.Search("   ", project))
    End Sub

    <Fact>
    Public Sub DoneStampsCompletionOnceAndOtherStatusesClearIt()
        Dim task As New TaskItem()
        ' The first change to Done stamps CompletedDate.
        TaskStatusTransition.Apply(task, TaskStatus.Done)
        Dim completed = task.CompletedDate
        Assert.True(completed.HasValue)

        ' Applying Done again keeps the first stamp and does not refresh it.
        TaskStatusTransition.Apply(task, TaskStatus.Done)
        Assert.Equal(completed, task.CompletedDate)

        ' Moving from Done to another status, here Review, clears the completion date.
        TaskStatusTransition.Apply(task, TaskStatus.Review)
        Assert.Null(task.CompletedDate)
    End Sub

    <Fact>
    Public Sub InProgressSetsAStartDateOnlyWhereThereIsNone()
        Dim fresh As New TaskItem()
        ' InProgress gives a task that has no start date today's date as its start.
        TaskStatusTransition.Apply(fresh, TaskStatus.InProgress)
        Assert.Equal(CType(Date.Today, Date?), fresh.StartDate)

        Dim started As New TaskItem With {.StartDate = #2026-01-05#}
        ' A start date that is already set is kept unchanged.
        TaskStatusTransition.Apply(started, TaskStatus.InProgress)
        Assert.Equal(CType(#2026-01-05#, Date?), started.StartDate)
    End Sub
End Class
