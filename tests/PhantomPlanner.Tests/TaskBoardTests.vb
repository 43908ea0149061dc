Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.ViewModels
Imports Xunit

Public Class TaskBoardTests

    <Fact>
    Public Sub TheBoardFollowsTheSavedColumnOrderAndKeepsTheStatusesItLacks()
        Dim project As New Project()
        ' As ProjectSettingsViewModel saves it after Done was moved to the front.
        project.Settings.KanbanColumnOrder = New ObservableCollection(Of String)({"Done", "Backlog", "ToDo", "InProgress", "Review", "Blocked"})
        Dim projects As New ProjectServiceDouble(project)

        Dim board As New KanbanBoardViewModel(projects, Nothing)
        ' When the saved list names all six statuses, the columns follow it exactly.
        Assert.Equal({TaskStatus.Done, TaskStatus.Backlog, TaskStatus.ToDo, TaskStatus.InProgress, TaskStatus.Review, TaskStatus.Blocked},
                     board.Columns.Select(Function(c) c.Status))

        ' The unknown name is skipped and the second Review is ignored; the statuses missing from
        ' the list follow Review in their default order.
        project.Settings.KanbanColumnOrder = New ObservableCollection(Of String)({"Review", "Unknown", "Review"})
        board = New KanbanBoardViewModel(projects, Nothing)
        Assert.Equal({TaskStatus.Review, TaskStatus.Backlog, TaskStatus.ToDo, TaskStatus.InProgress, TaskStatus.Done, TaskStatus.Blocked},
                     board.Columns.Select(Function(c) c.Status))
    End Sub

    <Fact>
    Public Sub TagsEnteredInTheTaskEditorAreSavedAndFoundByTheTagFilter()
        Dim project As New Project()
        Dim storyboard As New TaskItem With {.Title = "Storyboard"}
        project.Tasks.Add(storyboard)
        project.Tasks.Add(New TaskItem With {.Title = "Untagged"})
        Dim projects As New ProjectServiceDouble(project)

        ' As DialogService.ShowTaskEditor joins the editor to its view model.
        Dim editor As New TaskDetailViewModel(storyboard, projects) With {.TagsText = " sketch, ,act two "}
        ' Saving writes the parsed tags back to the task that was passed in.
        editor.SaveCommand.Execute(Nothing)

        Assert.Equal({"sketch", "act two"}, storyboard.Tags)
        ' A new editor on the same task joins the saved tags with a comma and a space.
        Assert.Equal("sketch, act two", New TaskDetailViewModel(storyboard, projects).TagsText)
        Dim tasks As New TaskListViewModel(projects, Nothing) With {.FilterTag = "act two"}
        ' Filtering on the tag act two keeps only the tagged task and leaves out the untagged one.
        Assert.Same(storyboard, Assert.Single(tasks.FilteredTasks))
    End Sub
End Class
