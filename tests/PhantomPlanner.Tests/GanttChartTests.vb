Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels
Imports Xunit

Public Class GanttChartTests

    <Fact>
    Public Sub CriticalPathMarksTheWholeLongestChain()
        Dim project As New Project()
        Dim a As New TaskItem With {.Title = "A", .StartDate = #2027-01-01#, .DueDate = #2027-01-11#}
        Dim b As New TaskItem With {.Title = "B", .StartDate = #2027-01-11#, .DueDate = #2027-01-16#}
        b.DependencyIds.Add(a.Id)
        Dim c As New TaskItem With {.Title = "C", .StartDate = #2027-01-01#, .DueDate = #2027-01-04#}
        project.Tasks.Add(a)
        project.Tasks.Add(b)
        project.Tasks.Add(c)

        Dim gantt As New GanttChartViewModel(New ProjectServiceDouble(project)) With {.ShowCriticalPath = True}

        Dim critical = gantt.Rows.Where(Function(r) r.IsCriticalPath).Select(Function(r) r.Label).OrderBy(Function(l) l)
        Assert.Equal({"A", "B"}, critical)
    End Sub
End Class
