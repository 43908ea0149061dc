Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports Phantom_Planner.ViewModels
Imports Phantom_Planner.ViewModels.Base
Imports Xunit

Public Class ShellViewModelTests

    <Fact>
    Public Sub SectionsNavigateAndTheStatusHidesBudgetFiguresWhileUnlicensed()
        Dim project As New Project With {.Name = "Night Shift"}
        project.Tasks.Add(New TaskItem With {.Status = TaskStatus.Done})
        project.Tasks.Add(New TaskItem With {.Status = TaskStatus.ToDo})
        Dim crew As New BudgetCategory With {.Name = "Crew", .PlannedAmount = 100D}
        crew.Expenses.Add(New Expense With {.Amount = 40D})
        project.BudgetCategories.Add(crew)
        Dim projects As New ProjectServiceDouble(project)
        ' The factory serves only the two view models this test navigates to.
        Dim navigation As New NavigationService(
            Function(vmType) As ViewModelBase
                If vmType Is GetType(KanbanBoardViewModel) Then Return New KanbanBoardViewModel(projects, Nothing)
                If vmType Is GetType(GanttChartViewModel) Then Return New GanttChartViewModel(projects)
                Return Nothing
            End Function)
        ' This license is never activated, so the shell starts unlicensed.
        Using license As New LicenseService(116, "phantom-planner", "Phantom Planner", "Budget, People, Assets and Notes")
            Dim shell As New ShellViewModel(projects, navigation, Nothing, New SettingsService(), license)
            Dim changed As New List(Of String)
            ' Records every property-change name, so the test can check that switching views
            ' raises CurrentViewModel.
            AddHandler shell.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)

            ' The section names Board and Schedule map to the Kanban and Gantt view models.
            shell.NavigateCommand.Execute("Board")
            Assert.IsType(Of KanbanBoardViewModel)(shell.CurrentViewModel)
            shell.NavigateCommand.Execute("Schedule")
            Assert.IsType(Of GanttChartViewModel)(shell.CurrentViewModel)
            Assert.Contains(NameOf(ShellViewModel.CurrentViewModel), changed)

            ' The simulated edit makes the shell refresh its status texts from the current
            ' project.
            projects.RaiseProjectModified()
            Assert.Equal("Night Shift", shell.ProjectName)
            ' One of the two tasks is Done, so the text reads 1/2.
            Assert.Equal("Tasks: 1/2 done", shell.TaskProgressText)
            ' While unlicensed, the budget figures (40 spent of 100 planned) are replaced by the
            ' licence message.
            Assert.Equal("Budget: 🔒 licence required", shell.BudgetProgressText)
            Assert.False(shell.IsLicensed)
        End Using
    End Sub
End Class
