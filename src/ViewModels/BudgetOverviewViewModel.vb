' Turns the currently loaded project into the data behind a budget screen: summed planned and
' actual totals, a per-category list with an over-budget flag, per-person spending, and three
' chart series. Each handler that changes the project follows one order: perform the change,
' usually after a confirmation or editor dialog returns True, then call MarkDirty on the project
' service, then RefreshBudget. RefreshBudget builds new collections and assigns them through the
' property setters instead of editing the bound ones in place. Commands are built on first read
' and pass their parameter through only when it is the expected item type. The small classes at
' the end hold the values those refreshes produce.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels

    ''' <summary>
    ''' Reads and edits the project only through IProjectService.CurrentProject, and opens dialogs
    ''' only through IDialogService.
    ''' </summary>
    Public Class BudgetOverviewViewModel
        Inherits ViewModelBase

        Private ReadOnly _projectService As IProjectService
        Private ReadOnly _dialogService As IDialogService

        ''' <summary>
        ''' RefreshBudget runs at construction. If no project is loaded then, CostPerPerson and the
        ''' three chart collections stay Nothing until a later refresh finds a project.
        ''' </summary>
        Public Sub New(projectService As IProjectService, dialogService As IDialogService)
            _projectService = projectService
            _dialogService = dialogService
            _categories = New ObservableCollection(Of BudgetCategoryItem)()
            RefreshBudget()
        End Sub

        ' Totals
        Private _totalPlanned As Decimal
        ''' <summary>
        ''' The four totals are written by RefreshBudget and derived from the same category loop, so
        ''' they always describe the same set of categories.
        ''' </summary>
        Public Property TotalPlanned As Decimal
            Get
                Return _totalPlanned
            End Get
            Set(value As Decimal)
                SetProperty(_totalPlanned, value)
            End Set
        End Property

        Private _totalActual As Decimal
        Public Property TotalActual As Decimal
            Get
                Return _totalActual
            End Get
            Set(value As Decimal)
                SetProperty(_totalActual, value)
            End Set
        End Property

        Private _totalRemaining As Decimal
        Public Property TotalRemaining As Decimal
            Get
                Return _totalRemaining
            End Get
            Set(value As Decimal)
                SetProperty(_totalRemaining, value)
            End Set
        End Property

        ''' <summary>
        ''' A percentage rather than a fraction: 450 spent of 600 planned gives 75. It rises above
        ''' 100 when spending exceeds the plan.
        ''' </summary>
        Private _percentUsed As Double
        Public Property PercentUsed As Double
            Get
                Return _percentUsed
            End Get
            Set(value As Double)
                SetProperty(_percentUsed, value)
            End Set
        End Property

        ' Budget categories list
        Private _categories As ObservableCollection(Of BudgetCategoryItem)
        ''' <summary>
        ''' Replaced with a fresh collection on every refresh, so views must rebind through this
        ''' property rather than hold on to an old instance.
        ''' </summary>
        Public Property Categories As ObservableCollection(Of BudgetCategoryItem)
            Get
                Return _categories
            End Get
            Set(value As ObservableCollection(Of BudgetCategoryItem))
                SetProperty(_categories, value)
            End Set
        End Property

        ' Category commands
        Private _addCategoryCommand As RelayCommand
        Public ReadOnly Property AddCategoryCommand As RelayCommand
            Get
                ' Created once on first access and reused after that. The command parameter is
                ' ignored here.
                If _addCategoryCommand Is Nothing Then _addCategoryCommand = New RelayCommand(Sub(param) OnAddCategory(), Nothing)
                Return _addCategoryCommand
            End Get
        End Property

        Private _deleteCategoryCommand As RelayCommand
        Public ReadOnly Property DeleteCategoryCommand As RelayCommand
            Get
                If _deleteCategoryCommand Is Nothing Then
                    _deleteCategoryCommand = New RelayCommand(Sub(param)
                                                                  ' TryCast gives Nothing for any other parameter
                                                                  ' type, so a mismatched binding makes the command do
                                                                  ' nothing.
                                                                  Dim item = TryCast(param, BudgetCategoryItem)
                                                                  If item IsNot Nothing Then
                                                                      OnDeleteCategory(item.Category)
                                                                  End If
                                                              End Sub, Nothing)
                End If
                Return _deleteCategoryCommand
            End Get
        End Property

        Private _editCategoryCommand As RelayCommand
        Public ReadOnly Property EditCategoryCommand As RelayCommand
            Get
                If _editCategoryCommand Is Nothing Then
                    _editCategoryCommand = New RelayCommand(Sub(param)
                                                                Dim item = TryCast(param, BudgetCategoryItem)
                                                                If item IsNot Nothing Then
                                                                    OnEditCategory(item.Category)
                                                                End If
                                                            End Sub, Nothing)
                End If
                Return _editCategoryCommand
            End Get
        End Property

        ' Expense commands
        Private _addExpenseCommand As RelayCommand
        Public ReadOnly Property AddExpenseCommand As RelayCommand
            Get
                If _addExpenseCommand Is Nothing Then
                    _addExpenseCommand = New RelayCommand(Sub(param)
                                                              Dim item = TryCast(param, BudgetCategoryItem)
                                                              If item IsNot Nothing Then
                                                                  OnAddExpense(item.Category)
                                                              End If
                                                          End Sub, Nothing)
                End If
                Return _addExpenseCommand
            End Get
        End Property

        Private _editExpenseCommand As RelayCommand
        Public ReadOnly Property EditExpenseCommand As RelayCommand
            Get
                If _editExpenseCommand Is Nothing Then
                    _editExpenseCommand = New RelayCommand(Sub(param)
                                                               ' Expense commands expect the Expense itself as the
                                                               ' parameter, unlike the category commands, which
                                                               ' expect the BudgetCategoryItem wrapper.
                                                               Dim item = TryCast(param, Models.Expense)
                                                               If item IsNot Nothing Then
                                                                   OnEditExpense(item)
                                                               End If
                                                           End Sub, Nothing)
                End If
                Return _editExpenseCommand
            End Get
        End Property

        Private _deleteExpenseCommand As RelayCommand
        Public ReadOnly Property DeleteExpenseCommand As RelayCommand
            Get
                If _deleteExpenseCommand Is Nothing Then
                    _deleteExpenseCommand = New RelayCommand(Sub(param)
                                                                 Dim item = TryCast(param, Models.Expense)
                                                                 If item IsNot Nothing Then
                                                                     OnDeleteExpense(item)
                                                                 End If
                                                             End Sub, Nothing)
                End If
                Return _deleteExpenseCommand
            End Get
        End Property

        ' Export command
        Private _exportBudgetCsvCommand As RelayCommand
        Public ReadOnly Property ExportBudgetCsvCommand As RelayCommand
            Get
                If _exportBudgetCsvCommand Is Nothing Then _exportBudgetCsvCommand = New RelayCommand(Sub(param) OnExportBudgetCsv(), Nothing)
                Return _exportBudgetCsvCommand
            End Get
        End Property

        ''' <summary>
        ''' Lists only active people with a positive expense total, highest total first.
        ''' </summary>
        Private _costPerPerson As ObservableCollection(Of CostPerPersonItem)
        Public Property CostPerPerson As ObservableCollection(Of CostPerPersonItem)
            Get
                Return _costPerPerson
            End Get
            Set(value As ObservableCollection(Of CostPerPersonItem))
                SetProperty(_costPerPerson, value)
            End Set
        End Property

        Private _pieChartData As ObservableCollection(Of ChartSlice)
        Public Property PieChartData As ObservableCollection(Of ChartSlice)
            Get
                Return _pieChartData
            End Get
            Set(value As ObservableCollection(Of ChartSlice))
                SetProperty(_pieChartData, value)
            End Set
        End Property

        Private _barChartData As ObservableCollection(Of BarChartPair)
        Public Property BarChartData As ObservableCollection(Of BarChartPair)
            Get
                Return _barChartData
            End Get
            Set(value As ObservableCollection(Of BarChartPair))
                SetProperty(_barChartData, value)
            End Set
        End Property

        ''' <summary>
        ''' One point per dated expense, in date order, carrying the running total up to that
        ''' expense.
        ''' </summary>
        Private _spendOverTimeData As ObservableCollection(Of SpendPoint)
        Public Property SpendOverTimeData As ObservableCollection(Of SpendPoint)
            Get
                Return _spendOverTimeData
            End Get
            Set(value As ObservableCollection(Of SpendPoint))
                SetProperty(_spendOverTimeData, value)
            End Set
        End Property

        ' Category command handlers
        Private Sub OnAddCategory()
            ' SortOrder is set to the current count, so with three categories the new one gets 3.
            ' That sorts it last whenever the existing orders are all below the count.
            If Not _projectService.IsProjectLoaded Then Return
            Dim category As New BudgetCategory() With {.Name = "New Category", .SortOrder = _projectService.CurrentProject.BudgetCategories.Count}
            _projectService.CurrentProject.BudgetCategories.Add(category)
            _projectService.MarkDirty()
            RefreshBudget()
        End Sub

        Private Sub OnDeleteCategory(category As BudgetCategory)
            ' The expenses live in category.Expenses, so removing the category from the project
            ' removes its expenses with it.
            If _dialogService.ShowConfirmation("Delete Category", $"Delete ""{category.Name}"" and all its expenses?") Then
                _projectService.CurrentProject.BudgetCategories.Remove(category)
                _projectService.MarkDirty()
                RefreshBudget()
            End If
        End Sub

        Private Sub OnEditCategory(category As BudgetCategory)
            ' The editor changes the category object in place; only an accepted edit marks the
            ' project dirty and refreshes the view.
            If _dialogService.ShowBudgetCategoryEditor(category) Then
                _projectService.MarkDirty()
                RefreshBudget()
            End If
        End Sub

        ' Expense command handlers
        Private Sub OnAddExpense(category As BudgetCategory)
            ' The expense is attached to the category only after the editor accepts it, so a
            ' cancelled add never reaches the project.
            Dim newExpense As New Expense()
            If _dialogService.ShowExpenseEditor(newExpense) Then
                category.Expenses.Add(newExpense)
                _projectService.MarkDirty()
                RefreshBudget()
            End If
        End Sub

        Private Sub OnEditExpense(selectedExpense As Expense)
            ' Edits happen directly on the shared Expense instance, and the category sums are read
            ' from the model again on refresh.
            If _dialogService.ShowExpenseEditor(selectedExpense) Then
                _projectService.MarkDirty()
                RefreshBudget()
            End If
        End Sub

        Private Sub OnDeleteExpense(selectedExpense As Expense)
            ' The :C format renders the amount as currency in the current culture.
            If _projectService.IsProjectLoaded AndAlso _dialogService.ShowConfirmation("Delete Expense", $"Delete this expense ({selectedExpense.Amount:C})?") Then
                ' Nothing here records which category owns the expense, so each category is tried
                ' in turn. The loop stops after the first successful Remove.
                For Each cat In _projectService.CurrentProject.BudgetCategories
                    If cat.Expenses.Remove(selectedExpense) Then Exit For
                Next
                _projectService.MarkDirty()
                RefreshBudget()
            End If
        End Sub

        Private Sub OnExportBudgetCsv()
            If Not _projectService.IsProjectLoaded Then Return
            ' A null or empty path is treated as a cancelled save dialog, and nothing is written.
            Dim path = _dialogService.ShowSaveFileDialog("CSV Files (*.csv)|*.csv", "budget-report.csv")
            If Not String.IsNullOrEmpty(path) Then
                Dim reportService As New Services.ReportService()
                reportService.ExportBudgetReportCsv(_projectService.CurrentProject, path)
                _dialogService.ShowMessage("Export Complete", "Budget report exported to CSV.")
            End If
        End Sub

        ' Refresh budget data and chart data collections
        Private Sub RefreshBudget()
            ' With no project, the totals drop to zero and the category list is emptied so the
            ' screen shows nothing stale for them.
            If Not _projectService.IsProjectLoaded Then
                TotalPlanned = 0
                TotalActual = 0
                TotalRemaining = 0
                PercentUsed = 0
                Categories = New ObservableCollection(Of BudgetCategoryItem)()
                Return
            End If

            Dim currentProject = _projectService.CurrentProject
            Dim plannedSum As Decimal = 0
            Dim actualSum As Decimal = 0
            Dim categoryItems As New ObservableCollection(Of BudgetCategoryItem)()

            ' Sorting by SortOrder affects only the list order; the sums are the same in any
            ' order.
            For Each category In currentProject.BudgetCategories.OrderBy(Function(c) c.SortOrder)
                plannedSum += category.PlannedAmount
                actualSum += category.ActualAmount

                ' Over budget means strictly greater: planned 500 with actual 620 is flagged,
                ' while 500 against 500 is not. The flag is computed once here and does not follow
                ' later changes to the category.
                Dim item As New BudgetCategoryItem() With {
                    .Category = category,
                    .IsOverBudget = (category.ActualAmount > category.PlannedAmount)
                }
                categoryItems.Add(item)
            Next

            TotalPlanned = plannedSum
            TotalActual = actualSum
            ' Negative when overspent: planned 1000 with actual 1200 gives -200.
            TotalRemaining = plannedSum - actualSum

            ' The guard avoids dividing by zero. With nothing planned, the percentage shows 0 even
            ' if money has been spent.
            PercentUsed = If(plannedSum > 0, Convert.ToDouble(actualSum) / Convert.ToDouble(plannedSum) * 100, 0)

            Categories = categoryItems

            ' Cost per person
            Dim personItems As New ObservableCollection(Of CostPerPersonItem)()
            ' Each active person is matched against every expense in every category. Expenses with
            ' no PersonId count toward no one, and people whose total is zero are left out.
            For Each activePerson In currentProject.People.Where(Function(p) p.IsActive)
                Dim personTotal As Decimal = 0
                For Each cat In currentProject.BudgetCategories
                    For Each exp In cat.Expenses
                        If exp.PersonId.HasValue AndAlso exp.PersonId.Value = activePerson.Id Then
                            personTotal += exp.Amount
                        End If
                    Next
                Next
                If personTotal > 0 Then
                    ' Trim removes the stray space left when the first or last name is empty.
                    personItems.Add(New CostPerPersonItem() With {
                        .Name = $"{activePerson.FirstName} {activePerson.LastName}".Trim(),
                        .TotalCost = personTotal
                    })
                End If
            Next
            ' Sorted after the loop so the largest spender comes first.
            CostPerPerson = New ObservableCollection(Of CostPerPersonItem)(personItems.OrderByDescending(Function(c) c.TotalCost))

            BuildChartData(currentProject)
        End Sub

        ''' <summary>
        ''' Walks BudgetCategories in their stored order, not by SortOrder, so chart order can
        ''' differ from the Categories list.
        ''' </summary>
        Private Sub BuildChartData(sourceProject As Project)
            Dim pieItems = New ObservableCollection(Of ChartSlice)()
            For Each c In sourceProject.BudgetCategories
                ' Only categories with a positive planned amount get a slice, since a zero or
                ' negative slice has no meaningful share of a pie.
                If c.PlannedAmount > 0 Then pieItems.Add(New ChartSlice() With {.Label = c.Name, .Value = Convert.ToDouble(c.PlannedAmount)})
            Next
            PieChartData = pieItems

            Dim barItems = New ObservableCollection(Of BarChartPair)()
            ' Every category gets a bar, including those with nothing planned, so actual spending
            ' is shown even where no budget was set.
            For Each c In sourceProject.BudgetCategories
                barItems.Add(New BarChartPair() With {
                    .Label = c.Name,
                    .Planned = Convert.ToDouble(c.PlannedAmount),
                    .Actual = Convert.ToDouble(c.ActualAmount)
                })
            Next
            BarChartData = barItems

            ' Expenses still holding DateTime.MinValue are treated as undated and skipped. OrderBy
            ' is a stable sort, so expenses on the same date keep their category order.
            Dim allExpenses = sourceProject.BudgetCategories.SelectMany(Function(c) c.Expenses).Where(Function(e) e.Date <> DateTime.MinValue).OrderBy(Function(e) e.Date).ToList()
            Dim spendItems = New ObservableCollection(Of SpendPoint)()
            Dim cumulative As Double = 0
            ' Running total: 50 on the 1st and 100 on the 3rd give the points (1st, 50) and (3rd,
            ' 150).
            For Each spend In allExpenses
                cumulative += Convert.ToDouble(spend.Amount)
                spendItems.Add(New SpendPoint() With {.PointDate = spend.Date, .CumulativeAmount = cumulative})
            Next
            SpendOverTimeData = spendItems
        End Sub

    End Class

    ' Item wrapper with over-budget flag
    Public Class BudgetCategoryItem
        ''' <summary>
        ''' Wraps the model category so views can bind to it together with its over-budget flag.
        ''' </summary>
        Public Property Category As BudgetCategory
        Public Property IsOverBudget As Boolean
    End Class

    ' Cost per person display model
    Public Class CostPerPersonItem
        Public Property Name As String
        Public Property TotalCost As Decimal
    End Class

    ' Pie chart slice data
    Public Class ChartSlice
        ''' <summary>
        ''' Defaults to an empty string so a label is never Nothing even if it is not set.
        ''' </summary>
        Public Property Label As String = String.Empty
        Public Property Value As Double
    End Class

    ' Planned vs actual pair for the bar chart
    Public Class BarChartPair
        Public Property Label As String = String.Empty
        Public Property Planned As Double
        Public Property Actual As Double
    End Class

    ' Cumulative spend at a given date
    Public Class SpendPoint
        ''' <summary>
        ''' Taken from the expense's own date, which BuildChartData has already checked is not
        ''' DateTime.MinValue.
        ''' </summary>
        Public Property PointDate As DateTime
        Public Property CumulativeAmount As Double
    End Class

End Namespace
