Imports Phantom_Planner.Models
Imports Phantom_Planner.ViewModels
Imports Xunit

Public Class BudgetOverviewTests

    <Fact>
    Public Sub TotalsAndChartDataFollowTheCategoriesAndExpenses()
        Dim project As New Project()
        ' Crew plans 200 and spends 150 + 100 = 250, so it is over budget. Props plans 0 and
        ' spends 50. That gives totals of 200 planned, 300 actual, 200 - 300 = -100 remaining and
        ' 300 / 200 = 150 percent used.
        Dim crew As New BudgetCategory With {.Name = "Crew", .PlannedAmount = 200D, .SortOrder = 1}
        crew.Expenses.Add(New Expense With {.Amount = 150D, .Date = #2027-02-10#})
        crew.Expenses.Add(New Expense With {.Amount = 100D, .Date = #2027-02-01#})
        ' Props has the lower SortOrder, so it is expected first in Categories even though it is
        ' added second. That makes Categories(1) Crew.
        Dim props As New BudgetCategory With {.Name = "Props", .PlannedAmount = 0D, .SortOrder = 0}
        ' The expense dated Date.MinValue is expected to stay out of the spend-over-time series.
        props.Expenses.Add(New Expense With {.Amount = 50D, .Date = Date.MinValue})
        project.BudgetCategories.Add(crew)
        project.BudgetCategories.Add(props)

        Dim budget As New BudgetOverviewViewModel(New ProjectServiceDouble(project), Nothing)

        Assert.Equal(200D, budget.TotalPlanned)
        Assert.Equal(300D, budget.TotalActual)
        Assert.Equal(-100D, budget.TotalRemaining)
        Assert.Equal(150.0, budget.PercentUsed)
        Assert.Equal({"Props", "Crew"}, budget.Categories.Select(Function(c) c.Category.Name))
        Assert.True(budget.Categories(1).IsOverBudget)
        Assert.Equal("Crew", Assert.Single(budget.PieChartData).Label)
        Assert.Equal({250.0, 50.0}, budget.BarChartData.Select(Function(b) b.Actual))
        ' The remaining dated expenses run Feb 1 (100) then Feb 10 (150), so the running totals
        ' are 100 and 100 + 150 = 250.
        Assert.Equal({100.0, 250.0}, budget.SpendOverTimeData.Select(Function(p) p.CumulativeAmount))
    End Sub
End Class
