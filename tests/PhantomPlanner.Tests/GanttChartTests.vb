Imports System.Globalization
Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels
Imports Xunit

Public Class GanttChartTests

    <Fact>
    Public Sub CriticalPathMarksTheWholeLongestChain()
        Dim project As New Project()
        ' A runs 10 days and B, which depends on A, runs 5 more, so the chain A→B spans 15 days. C
        ' stands alone at 3 days and so stays off the critical path.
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

    <Fact>
    Public Sub ATaskRescheduledPastTheChartsRangeIsDrawnAtItsNewDates()
        Dim project As New Project()
        Dim task As New TaskItem With {.Title = "Mix", .StartDate = Date.Today, .DueDate = Date.Today.AddDays(5)}
        project.Tasks.Add(task)
        Dim gantt As New GanttChartViewModel(New ProjectServiceDouble(project))
        ' Two years ahead lies past the range the chart was built with for a task starting today.
        ' The bar can only match the new dates if the chart widens its range after the reschedule.
        Dim newStart = Date.Today.AddYears(2)

        gantt.RescheduleTaskCommand.Execute(New RescheduleArgs With {.TaskId = task.Id, .NewStartDate = newStart, .NewEndDate = newStart.AddDays(10)})

        Dim row = gantt.Rows.Single(Function(r) r.TaskId = task.Id)
        ' XToDate maps a horizontal position back to a date. Both bar ends are expected to land
        ' within a minute of the new start and end.
        Assert.Equal(newStart, gantt.XToDate(row.BarX), TimeSpan.FromMinutes(1))
        Assert.Equal(newStart.AddDays(10), gantt.XToDate(row.BarX + row.BarWidth), TimeSpan.FromMinutes(1))
        Assert.Equal(CType(newStart, Date?), task.StartDate)
    End Sub

    <Fact>
    Public Sub DependencyArrowDataKeepsADecimalPointUnderADecimalCommaCulture()
        Dim project As New Project()
        Dim a As New TaskItem With {.Title = "A", .StartDate = #2027-01-01#, .DueDate = #2027-01-11#}
        Dim b As New TaskItem With {.Title = "B", .StartDate = #2027-01-13#, .DueDate = #2027-01-20#}
        b.DependencyIds.Add(a.Id)
        project.Tasks.Add(a)
        project.Tasks.Add(b)
        Dim saved = CultureInfo.CurrentCulture
        Try
            ' de-DE writes decimals with a comma, which would clash with the comma that separates
            ' x and y in the path data.
            CultureInfo.CurrentCulture = New CultureInfo("de-DE")
            ' A zoom of 1.3 makes fractional coordinates likely, so decimal separators actually
            ' appear in the data.
            Dim gantt As New GanttChartViewModel(New ProjectServiceDouble(project)) With {.ZoomLevel = 1.3}

            Dim data = Assert.Single(gantt.DependencyArrows).Data
            Assert.Contains(".", data)
            ' Every token holding a comma must be exactly one x,y pair whose parts both parse
            ' under the invariant culture.
            For Each point In data.Split(" "c).Where(Function(token) token.Contains(","))
                Dim xy = point.Split(","c)
                Assert.Equal(2, xy.Length)
                Assert.True(Double.TryParse(xy(0), NumberStyles.Float, CultureInfo.InvariantCulture, Nothing))
                Assert.True(Double.TryParse(xy(1), NumberStyles.Float, CultureInfo.InvariantCulture, Nothing))
            Next
        Finally
            ' The culture is restored even on failure, so later tests do not run under de-DE.
            CultureInfo.CurrentCulture = saved
        End Try
    End Sub
End Class
