' Builds the project dashboard's figures from the currently loaded project and exposes them as
' bindable properties and commands. The constructor stores four services and calls Refresh at
' once, so the properties hold values before any view reads them. Refresh either clears the
' figures when no project is loaded or runs eight Compute methods over the current project. Each
' Compute method builds a fresh collection or value and assigns it through its property setter
' rather than editing the existing collection. The refresh and export commands are created lazily
' and reuse the same services.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
''' <summary>
''' ViewModel for the project dashboard.
''' </summary>
Public Class DashboardViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' The four services are supplied by the caller and kept for the view model's lifetime; the
    ''' constructor already uses the project service through Refresh.
    ''' </summary>
    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _navigationService As INavigationService
    Private ReadOnly _dialogService As IDialogService
    Private ReadOnly _reportService As IReportService

    Public Sub New(
        projectService As IProjectService,
        navigationService As INavigationService,
        dialogService As IDialogService,
        reportService As IReportService)
        _projectService = projectService
        _navigationService = navigationService
        _dialogService = dialogService
        _reportService = reportService
        ' Populating here means a newly created dashboard shows current figures without needing
        ' RefreshCommand to run first.
        Refresh()
    End Sub

    ' --- Progress Summary ---
    Private _overallProgressPercent As Double
    Public Property OverallProgressPercent As Double
        Get
            Return _overallProgressPercent
        End Get
        Set(value As Double)
            ' Every setter in this class goes through the base class SetProperty rather than
            ' writing the field directly.
            SetProperty(_overallProgressPercent, value)
        End Set
    End Property

    Private _totalTasks As Integer
    Public Property TotalTasks As Integer
        Get
            Return _totalTasks
        End Get
        Set(value As Integer)
            SetProperty(_totalTasks, value)
        End Set
    End Property

    Private _completedTasks As Integer
    Public Property CompletedTasks As Integer
        Get
            Return _completedTasks
        End Get
        Set(value As Integer)
            SetProperty(_completedTasks, value)
        End Set
    End Property

    Private _phaseProgressItems As ObservableCollection(Of PhaseProgressItem)
    Public Property PhaseProgressItems As ObservableCollection(Of PhaseProgressItem)
        Get
            Return _phaseProgressItems
        End Get
        Set(value As ObservableCollection(Of PhaseProgressItem))
            SetProperty(_phaseProgressItems, value)
        End Set
    End Property

    ' --- Task Status Breakdown ---
    Private _tasksByStatus As ObservableCollection(Of StatusCountItem)
    Public Property TasksByStatus As ObservableCollection(Of StatusCountItem)
        Get
            Return _tasksByStatus
        End Get
        Set(value As ObservableCollection(Of StatusCountItem))
            SetProperty(_tasksByStatus, value)
        End Set
    End Property

    ' --- Budget Health ---
    Private _budgetHealthPercent As Double
    Public Property BudgetHealthPercent As Double
        Get
            Return _budgetHealthPercent
        End Get
        Set(value As Double)
            SetProperty(_budgetHealthPercent, value)
        End Set
    End Property

    Private _isBudgetOverBudget As Boolean
    Public Property IsBudgetOverBudget As Boolean
        Get
            Return _isBudgetOverBudget
        End Get
        Set(value As Boolean)
            SetProperty(_isBudgetOverBudget, value)
        End Set
    End Property

    Private _totalPlanned As Decimal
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

    ' --- Upcoming Deadlines ---
    Private _upcomingDeadlines As ObservableCollection(Of TaskItem)
    Public Property UpcomingDeadlines As ObservableCollection(Of TaskItem)
        Get
            Return _upcomingDeadlines
        End Get
        Set(value As ObservableCollection(Of TaskItem))
            SetProperty(_upcomingDeadlines, value)
        End Set
    End Property

    Private _overdueTasks As ObservableCollection(Of TaskItem)
    Public Property OverdueTasks As ObservableCollection(Of TaskItem)
        Get
            Return _overdueTasks
        End Get
        Set(value As ObservableCollection(Of TaskItem))
            SetProperty(_overdueTasks, value)
        End Set
    End Property

    Private _overdueCount As Integer
    Public Property OverdueCount As Integer
        Get
            Return _overdueCount
        End Get
        Set(value As Integer)
            SetProperty(_overdueCount, value)
        End Set
    End Property

    ' --- Milestone Countdown ---
    Private _nextMilestoneName As String = String.Empty
    Public Property NextMilestoneName As String
        Get
            Return _nextMilestoneName
        End Get
        Set(value As String)
            SetProperty(_nextMilestoneName, value)
        End Set
    End Property

    Private _daysUntilNextMilestone As Integer
    Public Property DaysUntilNextMilestone As Integer
        Get
            Return _daysUntilNextMilestone
        End Get
        Set(value As Integer)
            SetProperty(_daysUntilNextMilestone, value)
        End Set
    End Property

    Private _hasNextMilestone As Boolean
    Public Property HasNextMilestone As Boolean
        Get
            Return _hasNextMilestone
        End Get
        Set(value As Boolean)
            SetProperty(_hasNextMilestone, value)
        End Set
    End Property

    ' --- Team Workload ---
    Private _teamWorkload As ObservableCollection(Of WorkloadItem)
    Public Property TeamWorkload As ObservableCollection(Of WorkloadItem)
        Get
            Return _teamWorkload
        End Get
        Set(value As ObservableCollection(Of WorkloadItem))
            SetProperty(_teamWorkload, value)
        End Set
    End Property

    ' --- Recently Modified ---
    Private _recentlyModified As ObservableCollection(Of RecentItem)
    Public Property RecentlyModified As ObservableCollection(Of RecentItem)
        Get
            Return _recentlyModified
        End Get
        Set(value As ObservableCollection(Of RecentItem))
            SetProperty(_recentlyModified, value)
        End Set
    End Property

    ' --- Commands ---
    Public ReadOnly Property NavigateToTasksCommand As RelayCommand
        Get
            ' The command is built on first access and cached, so every read returns the same
            ' instance; the lambda ignores its parameter.
            If _navigateToTasksCommand Is Nothing Then _navigateToTasksCommand = New RelayCommand(Sub(param) _navigationService.NavigateTo(Of TaskListViewModel)(), Nothing)
            Return _navigateToTasksCommand
        End Get
    End Property
    Private _navigateToTasksCommand As RelayCommand

    Public ReadOnly Property RefreshCommand As RelayCommand
        Get
            ' Rerunning Refresh rebuilds every collection from the project, so bound lists are
            ' replaced as whole objects rather than updated item by item.
            If _refreshCommand Is Nothing Then _refreshCommand = New RelayCommand(Sub(param) Refresh(), Nothing)
            Return _refreshCommand
        End Get
    End Property
    Private _refreshCommand As RelayCommand

    Public ReadOnly Property ExportSummaryCommand As RelayCommand
        Get
            If _exportSummaryCommand Is Nothing Then _exportSummaryCommand = New RelayCommand(Sub(param) OnExportSummary(), Nothing)
            Return _exportSummaryCommand
        End Get
    End Property
    Private _exportSummaryCommand As RelayCommand

    ''' <summary>
    ''' Does nothing when no project is loaded. A null or empty path from the save dialog, such as
    ''' when the user cancels, also ends the export without a message.
    ''' </summary>
    Private Sub OnExportSummary()
        If Not _projectService.IsProjectLoaded Then Return

        Dim path = _dialogService.ShowSaveFileDialog("PDF Files (*.pdf)|*.pdf", "project-summary.pdf")
        If String.IsNullOrEmpty(path) Then Return

        _reportService.ExportProjectSummaryPdf(_projectService.CurrentProject, path)
        ' This line only runs after ExportProjectSummaryPdf returns, so an exception from the
        ' export skips the confirmation message.
        _dialogService.ShowMessage("Export Complete", "Project summary exported to PDF.")
    End Sub

    Private Sub Refresh()
        ' With no project loaded, the counters, totals and collections are reset to zero or to new
        ' empty collections. NextMilestoneName, DaysUntilNextMilestone and IsBudgetOverBudget are
        ' not assigned on this path.
        If Not _projectService.IsProjectLoaded Then
            OverallProgressPercent = 0
            TotalTasks = 0
            CompletedTasks = 0
            PhaseProgressItems = New ObservableCollection(Of PhaseProgressItem)()
            TasksByStatus = New ObservableCollection(Of StatusCountItem)()
            BudgetHealthPercent = 0
            TotalPlanned = 0
            TotalActual = 0
            UpcomingDeadlines = New ObservableCollection(Of TaskItem)()
            OverdueTasks = New ObservableCollection(Of TaskItem)()
            OverdueCount = 0
            HasNextMilestone = False
            TeamWorkload = New ObservableCollection(Of WorkloadItem)()
            RecentlyModified = New ObservableCollection(Of RecentItem)()
            Return
        End If

        Dim project = _projectService.CurrentProject

        ' Each Compute method reads the project on its own and none reads another's output, so
        ' these eight calls can run in any order.
        ComputeProgress(project)
        ComputePhaseProgress(project)
        ComputeTasksByStatus(project)
        ComputeBudgetHealth(project)
        ComputeDeadlines(project)
        ComputeMilestoneCountdown(project)
        ComputeTeamWorkload(project)
        ComputeRecentlyModified(project)
    End Sub

    Private Sub ComputeProgress(project As Project)
        TotalTasks = project.Tasks.Count
        CompletedTasks = project.Tasks.Where(Function(t) t.Status = TaskStatus.Done).Count()
        ' The guard gives 0 for a project with no tasks instead of dividing by zero. For example,
        ' 3 done out of 12 gives 25.
        OverallProgressPercent = If(TotalTasks > 0, CDbl(CompletedTasks) / TotalTasks * 100, 0)
    End Sub

    Private Sub ComputePhaseProgress(project As Project)
        Dim items As New ObservableCollection(Of PhaseProgressItem)()

        ' Phases are listed by SortOrder. Tasks whose PhaseId matches no phase are left out of
        ' every phase item but are still counted in TotalTasks.
        For Each phase In project.Phases.OrderBy(Function(p) p.SortOrder)
            ' phaseTasks is a deferred query, so it is evaluated again by each Count below. For
            ' example, 2 done out of 5 gives 40.
            Dim phaseTasks = project.Tasks.Where(Function(t) t.PhaseId = phase.Id)
            Dim phaseTotal = phaseTasks.Count()
            Dim phaseDone = phaseTasks.Where(Function(t) t.Status = TaskStatus.Done).Count()
            Dim phasePercent = If(phaseTotal > 0, CDbl(phaseDone) / phaseTotal * 100, 0)

            items.Add(New PhaseProgressItem() With {
                .Name = phase.Name,
                .Percent = phasePercent,
                .Color = phase.Color,
                .TotalTasks = phaseTotal,
                .DoneTasks = phaseDone
            })
        Next

        PhaseProgressItems = items
    End Sub

    Private Sub ComputeTasksByStatus(project As Project)
        Dim items As New ObservableCollection(Of StatusCountItem)()

        ' Statuses are visited in the enum's declared order, and a status with no tasks gets no
        ' item, so the list can be shorter than the enum.
        For Each status As TaskStatus In [Enum].GetValues(GetType(TaskStatus))
            Dim count = project.Tasks.Where(Function(t) t.Status = status).Count()
            If count > 0 Then
                items.Add(New StatusCountItem() With {
                    .Status = status,
                    .Count = count,
                    .Percent = If(project.Tasks.Count > 0, CDbl(count) / project.Tasks.Count * 100, 0)
                })
            End If
        Next

        TasksByStatus = items
    End Sub

    Private Sub ComputeBudgetHealth(project As Project)
        Dim plannedSum = 0D
        Dim actualSum = 0D
        ' Planned and actual amounts are summed as Decimal and only converted to Double for the
        ' percentage.
        For Each cat In project.BudgetCategories
            plannedSum += cat.PlannedAmount
            actualSum += cat.ActualAmount
        Next

        TotalPlanned = plannedSum
        TotalActual = actualSum
        ' When nothing is planned (a sum of zero or less) the percentage is 0, so the project
        ' never shows as over budget. For example, planned 1000 with actual 1250 gives 125.
        BudgetHealthPercent = If(plannedSum > 0, CDbl(actualSum) / CDbl(plannedSum) * 100, 0)
        ' Exactly 100 percent counts as on budget; only values strictly above 100 set the flag.
        IsBudgetOverBudget = BudgetHealthPercent > 100
    End Sub

    Private Sub ComputeDeadlines(project As Project)
        ' DateTime.Today is midnight, so the window runs from midnight today to midnight fourteen
        ' days later, inclusive at both ends. A due date later than midnight on the fourteenth day
        ' falls outside it.
        Dim twoWeeksFromNow = DateTime.Today.AddDays(14)

        ' Undated and Done tasks are excluded. After sorting, only the ten earliest due dates are
        ' kept.
        Dim upcoming = project.Tasks _
            .Where(Function(t) t.DueDate.HasValue AndAlso t.DueDate.Value >= DateTime.Today AndAlso t.DueDate.Value <= twoWeeksFromNow AndAlso t.Status <> TaskStatus.Done) _
            .OrderBy(Function(t) t.DueDate.Value) _
            .Take(10) _
            .ToList()

        UpcomingDeadlines = New ObservableCollection(Of TaskItem)(upcoming)

        ' Overdue means due strictly before today and not Done. This list is not capped, so
        ' OverdueCount is the full number of overdue tasks.
        Dim overdue = project.Tasks _
            .Where(Function(t) t.DueDate.HasValue AndAlso t.DueDate.Value < DateTime.Today AndAlso t.Status <> TaskStatus.Done) _
            .OrderBy(Function(t) t.DueDate.Value) _
            .ToList()

        OverdueTasks = New ObservableCollection(Of TaskItem)(overdue)
        OverdueCount = overdue.Count
    End Sub

    Private Sub ComputeMilestoneCountdown(project As Project)
        ' The next milestone is the earliest incomplete one dated today or later; incomplete
        ' milestones already past their date are skipped.
        Dim nextMs = project.Milestones _
            .Where(Function(m) Not m.IsCompleted AndAlso m.TargetDate >= DateTime.Today) _
            .OrderBy(Function(m) m.TargetDate) _
            .FirstOrDefault()

        If nextMs IsNot Nothing Then
            NextMilestoneName = nextMs.Name
            ' A milestone due today gives 0, and HasNextMilestone then tells it apart from having
            ' no milestone. CInt rounds fractional days, so a target of 2.5 days away gives 2
            ' under banker's rounding.
            DaysUntilNextMilestone = CInt((nextMs.TargetDate - DateTime.Today).TotalDays)
            HasNextMilestone = True
        Else
            NextMilestoneName = String.Empty
            DaysUntilNextMilestone = 0
            HasNextMilestone = False
        End If
    End Sub

    Private Sub ComputeTeamWorkload(project As Project)
        Dim items As New ObservableCollection(Of WorkloadItem)()

        ' Only active people get an entry, even if inactive people still hold open tasks.
        For Each person In project.People.Where(Function(p) p.IsActive)
            ' Tasks with a null AssigneeIds list are skipped. A task shared by several people adds
            ' its full estimate to each of them.
            Dim assignedTasks = project.Tasks _
                .Where(Function(t) t.AssigneeIds IsNot Nothing AndAlso t.AssigneeIds.Contains(person.Id) AndAlso t.Status <> TaskStatus.Done)

            Dim pendingHours = 0.0
            For Each task In assignedTasks
                ' Tasks without an estimate add nothing to the total, so a person whose only tasks
                ' are unestimated shows 0 pending hours.
                If task.EstimatedHours.HasValue Then
                    pendingHours += task.EstimatedHours.Value
                End If
            Next

            items.Add(New WorkloadItem() With {
                .Name = $"{person.FirstName} {person.LastName}".Trim(),
                .PendingHours = pendingHours
            })
        Next

        ' Normalize to percentage of max workload
        Dim maxHours = items.Select(Function(w) w.PendingHours).DefaultIfEmpty(0).Max()
        For Each item As WorkloadItem In items
            ' Percent is relative to the busiest person, not to any capacity. For example, 30 and
            ' 15 hours give 100 and 50. DefaultIfEmpty stops Max from throwing when nobody is
            ' active, and a maximum of 0 gives every person 0.
            item.Percent = If(maxHours > 0, item.PendingHours / maxHours * 100, 0)
        Next

        ' The list is sorted busiest first. OrderByDescending is stable, so people with equal
        ' hours keep their order from project.People.
        TeamWorkload = New ObservableCollection(Of WorkloadItem)(items.OrderByDescending(Function(w) w.PendingHours))
    End Sub

    Private Sub ComputeRecentlyModified(project As Project)
        Dim items As New List(Of RecentItem)()

        ' Task entries use the task's CreatedDate as their ModifiedDate, so tasks are ranked by
        ' when they were created.
        For Each task In project.Tasks
            items.Add(New RecentItem() With {
                .Name = task.Title,
                .ItemType = "Task",
                .ModifiedDate = task.CreatedDate
            })
        Next

        For Each asset In project.Assets
            items.Add(New RecentItem() With {
                .Name = asset.Name,
                .ItemType = "Asset",
                .ModifiedDate = asset.ModifiedDate
            })
        Next

        ' Tasks and assets are ranked together by date, newest first, and the ten most recent are
        ' kept whatever their type.
        Dim result = items.OrderByDescending(Function(i) i.ModifiedDate).Take(10).ToList()
        RecentlyModified = New ObservableCollection(Of RecentItem)(result)
    End Sub

End Class
End Namespace
