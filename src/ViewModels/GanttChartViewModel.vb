' Turns the loaded project from the project service into Gantt chart layout data: phase and task
' bar rows, milestone markers, timeline ticks, dependency arrow paths and critical-path flags, all
' as pixel offsets from one shared TimelineScaleHelper. ComputeDateRange sets the helper's date
' span, and RebuildLayout then rebuilds every collection in a fixed order, because milestones,
' arrows and critical-path marking all read the Rows built first. Changing scale, zoom or either
' display toggle reruns RebuildLayout only, while RefreshGantt and a reschedule recompute the date
' span first. Scroll-to-today and PNG export reach the view by setting a flag property to True and
' straight back to False. Every build path returns early while no project is loaded.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace ViewModels

Public Class GanttChartViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As IProjectService
    ''' <summary>
    ''' Single helper holding the date span, scale mode and zoom; every X offset and width in this
    ''' class comes from its DateToX, so its state must be set before any layout is built.
    ''' </summary>
    Private ReadOnly _scaleHelper As New TimelineScaleHelper()

    Public Sub New(projectService As IProjectService)
        _projectService = projectService
        ' Builds only if a project is already loaded; otherwise the collections stay empty until
        ' RefreshGantt is called.
        BuildGantt()
    End Sub

    Private _scaleMode As ScaleMode = ScaleMode.Month
    Public Property ScaleMode As ScaleMode
        Get
            Return _scaleMode
        End Get
        Set(value As ScaleMode)
            ' The helper and layout are only touched when SetProperty reports a change, so
            ' re-selecting the current mode does no rebuild.
            If SetProperty(_scaleMode, value, "ScaleMode") Then
                _scaleHelper.CurrentScaleMode = value
                RebuildLayout()
            End If
        End Set
    End Property

    Private _zoomLevel As Double = 1.0
    Public Property ZoomLevel As Double
        Get
            Return _zoomLevel
        End Get
        Set(value As Double)
            ' Clamped to 0.25–4.0 before storing, e.g. 5.0 is stored as 4.0 and 0.1 as 0.25, so a
            ' zoom-in step from 3.9 still lands on 4.0.
            If value < 0.25 Then value = 0.25
            If value > 4.0 Then value = 4.0
            If SetProperty(_zoomLevel, value, "ZoomLevel") Then
                _scaleHelper.ZoomLevel = value
                RebuildLayout()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Captured once when the view model is created and never refreshed, so TodayX keeps marking
    ''' that date even if the app stays open past midnight.
    ''' </summary>
    Private _todayDate As Date = Date.Today
    Public ReadOnly Property TodayDate As Date
        Get
            Return _todayDate
        End Get
    End Property

    Private _todayX As Double
    ''' <summary>
    ''' Pixel offset of the captured today date, recomputed by RebuildLayout at the current span,
    ''' scale and zoom.
    ''' </summary>
    Public Property TodayX As Double
        Get
            Return _todayX
        End Get
        Set(value As Double)
            SetProperty(_todayX, value, "TodayX")
        End Set
    End Property

    Private _showDependencies As Boolean = True
    Public Property ShowDependencies As Boolean
        Get
            Return _showDependencies
        End Get
        Set(value As Boolean)
            ' Toggling rebuilds the whole layout; when off, BuildDependencyArrows publishes an
            ' empty arrow collection.
            If SetProperty(_showDependencies, value, "ShowDependencies") Then
                RebuildLayout()
            End If
        End Set
    End Property

    Private _showCriticalPath As Boolean
    Public Property ShowCriticalPath As Boolean
        Get
            Return _showCriticalPath
        End Get
        Set(value As Boolean)
            ' Critical-path flags are only computed during a rebuild while this is True.
            If SetProperty(_showCriticalPath, value, "ShowCriticalPath") Then
                RebuildLayout()
            End If
        End Set
    End Property

    Private _dependencyArrows As New ObservableCollection(Of GanttDependencyArrow)
    Public Property DependencyArrows As ObservableCollection(Of GanttDependencyArrow)
        Get
            Return _dependencyArrows
        End Get
        Set(value As ObservableCollection(Of GanttDependencyArrow))
            SetProperty(_dependencyArrows, value, "DependencyArrows")
        End Set
    End Property

    Private _totalWidth As Double
    Public Property TotalWidth As Double
        Get
            Return _totalWidth
        End Get
        Set(value As Double)
            SetProperty(_totalWidth, value, "TotalWidth")
        End Set
    End Property

    Private _milestoneRowTop As Double
    ''' <summary>
    ''' Y offset of the shared milestone row, placed below all Gantt rows by BuildMilestones.
    ''' </summary>
    Public Property MilestoneRowTop As Double
        Get
            Return _milestoneRowTop
        End Get
        Set(value As Double)
            SetProperty(_milestoneRowTop, value, "MilestoneRowTop")
        End Set
    End Property

    Private _rows As New ObservableCollection(Of GanttRowItem)
    ''' <summary>
    ''' Each rebuild assigns a fresh collection through this setter rather than editing the old one
    ''' in place.
    ''' </summary>
    Public Property Rows As ObservableCollection(Of GanttRowItem)
        Get
            Return _rows
        End Get
        Set(value As ObservableCollection(Of GanttRowItem))
            SetProperty(_rows, value, "Rows")
        End Set
    End Property

    Private _milestoneRows As New ObservableCollection(Of GanttMilestoneItem)
    Public Property MilestoneRows As ObservableCollection(Of GanttMilestoneItem)
        Get
            Return _milestoneRows
        End Get
        Set(value As ObservableCollection(Of GanttMilestoneItem))
            SetProperty(_milestoneRows, value, "MilestoneRows")
        End Set
    End Property

    Private _tickMarks As New ObservableCollection(Of GanttTickMark)
    Public Property TickMarks As ObservableCollection(Of GanttTickMark)
        Get
            Return _tickMarks
        End Get
        Set(value As ObservableCollection(Of GanttTickMark))
            SetProperty(_tickMarks, value, "TickMarks")
        End Set
    End Property

    Private _majorTickMarks As New ObservableCollection(Of GanttTickMark)
    ''' <summary>
    ''' Top-level ticks whose Width spans to the next major tick, so a label can use that whole
    ''' span.
    ''' </summary>
    Public Property MajorTickMarks As ObservableCollection(Of GanttTickMark)
        Get
            Return _majorTickMarks
        End Get
        Set(value As ObservableCollection(Of GanttTickMark))
            SetProperty(_majorTickMarks, value, "MajorTickMarks")
        End Set
    End Property

    ' ---------- Commands ----------

    Private _zoomInCommand As RelayCommand
    Public ReadOnly Property ZoomInCommand As RelayCommand
        Get
            If _zoomInCommand Is Nothing Then
                ' Adds 0.25 per press; the second lambda reports the command usable only below
                ' 4.0, and the setter clamps any overshoot.
                _zoomInCommand = New RelayCommand(
                    Sub(param) ZoomLevel += 0.25,
                    Function(param) ZoomLevel < 4.0)
            End If
            Return _zoomInCommand
        End Get
    End Property

    Private _zoomOutCommand As RelayCommand
    Public ReadOnly Property ZoomOutCommand As RelayCommand
        Get
            If _zoomOutCommand Is Nothing Then
                ' Subtracts 0.25 per press and is usable only above 0.25; the setter clamps at the
                ' lower bound.
                _zoomOutCommand = New RelayCommand(
                    Sub(param) ZoomLevel -= 0.25,
                    Function(param) ZoomLevel > 0.25)
            End If
            Return _zoomOutCommand
        End Get
    End Property

    Private _scrollToTodayCommand As RelayCommand
    Public ReadOnly Property ScrollToTodayCommand As RelayCommand
        Get
            If _scrollToTodayCommand Is Nothing Then
                ' Only raises the ScrollToTodayRequested pulse; this class does no scrolling
                ' itself.
                _scrollToTodayCommand = New RelayCommand(
                    Sub(param) OnScrollToToday(), Nothing)
            End If
            Return _scrollToTodayCommand
        End Get
    End Property

    ''' <summary>
    ''' Sets zoom level so that the entire dated range fits in the given viewport width.
    ''' </summary>
    Public Sub ZoomToFit(viewportWidth As Double)
        ' Nothing to fit with a non-positive viewport or an empty date span; the day check also
        ' keeps the division below from dividing by zero.
        If viewportWidth <= 0 OrElse _scaleHelper.TotalDays <= 0 Then Return

        ' 40 pixels of the viewport are left out before the timeline is sized to fit.
        Dim labelColumnWidth As Integer = 40
        Dim availableWidth = viewportWidth - labelColumnWidth
        If availableWidth <= 0 Then Return

        ' Compute what ZoomLevel we need so that TotalDays * basePxPerDay * zoom = availableWidth
        ' basePxPerDay depends on scale mode: Day=40, Week=16, Month=4, Quarter=1.5
        Dim basePxPerDay As Double
        ' Per-day widths at zoom 1.0 for each mode, used to invert the width formula; any other
        ' mode falls back to the Month rate.
        Select Case _scaleMode
            Case ScaleMode.Day : basePxPerDay = 40.0
            Case ScaleMode.Week : basePxPerDay = 16.0
            Case ScaleMode.Month : basePxPerDay = 4.0
            Case ScaleMode.Quarter : basePxPerDay = 1.5
            Case Else : basePxPerDay = 4.0
        End Select

        ' Example: a 1240 px viewport leaves 1200; in Month mode with 150 days, 1200 / (150 × 4) =
        ' 2.0. With 30 days the result 10 is clamped to 4.0 on the next line.
        Dim desiredZoom = availableWidth / (_scaleHelper.TotalDays * basePxPerDay)
        desiredZoom = Math.Max(0.25, Math.Min(desiredZoom, 4.0))
        ' Goes through the property setter so the helper is updated and the layout rebuilt.
        ZoomLevel = desiredZoom
    End Sub

    Private _changeScaleCommand As RelayCommand
    Public ReadOnly Property ChangeScaleCommand As RelayCommand
        Get
            If _changeScaleCommand Is Nothing Then
                _changeScaleCommand = New RelayCommand(
                    Sub(param)
                        ' Accepts either a ScaleMode value or its name as a string; any other
                        ' parameter type is ignored.
                        If TypeOf param Is ScaleMode Then
                            ScaleMode = CType(param, ScaleMode)
                        ElseIf TypeOf param Is String Then
                            Dim parsed As ScaleMode
                            ' Enum.TryParse without ignoreCase is case-sensitive, so "week" is
                            ' ignored while "Week" switches the scale.
                            If [Enum].TryParse(Of ScaleMode)(CStr(param), parsed) Then
                                ScaleMode = parsed
                            End If
                        End If
                    End Sub, Nothing)
            End If
            Return _changeScaleCommand
        End Get
    End Property

    ''' <summary>
    ''' Set to True to request the View to scroll the timeline to today.
    ''' </summary>
    Private _scrollToTodayRequested As Boolean
    ''' <summary>
    ''' Never stays True: OnScrollToToday sets and clears it, so a listener must react to the change
    ''' to True.
    ''' </summary>
    Public Property ScrollToTodayRequested As Boolean
        Get
            Return _scrollToTodayRequested
        End Get
        Set(value As Boolean)
            SetProperty(_scrollToTodayRequested, value, "ScrollToTodayRequested")
        End Set
    End Property

    Private _rescheduleTaskCommand As RelayCommand
    Public ReadOnly Property RescheduleTaskCommand As RelayCommand
        Get
            If _rescheduleTaskCommand Is Nothing Then
                _rescheduleTaskCommand = New RelayCommand(
                    Sub(param) OnRescheduleTask(param), Nothing)
            End If
            Return _rescheduleTaskCommand
        End Get
    End Property

    Private _exportPngCommand As RelayCommand
    Public ReadOnly Property ExportPngCommand As RelayCommand
        Get
            If _exportPngCommand Is Nothing Then
                _exportPngCommand = New RelayCommand(
                    Sub(param) OnExportPng(param), Nothing)
            End If
            Return _exportPngCommand
        End Get
    End Property

    Private Sub OnScrollToToday()
        ' Set then cleared at once, so every press raises a change to True, even repeated presses,
        ' and the flag rests at False.
        ScrollToTodayRequested = True
        ScrollToTodayRequested = False
    End Sub

    ' ---------- Build ----------

    Private Sub BuildGantt()
        ' Called only from the constructor; later loads go through RefreshGantt.
        If Not _projectService.IsProjectLoaded Then Return

        Dim project = _projectService.CurrentProject

        ComputeDateRange(project)

        ' Pushed explicitly because the ScaleMode and ZoomLevel setters reach the helper only on a
        ' change, so the defaults Month and 1.0 would otherwise never be applied.
        _scaleHelper.CurrentScaleMode = _scaleMode
        _scaleHelper.ZoomLevel = _zoomLevel

        RebuildLayout()
    End Sub

    Private Sub ComputeDateRange(project As Project)
        ' The span always covers today through three months ahead, widened by any dated task,
        ' phase or milestone lying outside it; missing task and phase dates are skipped.
        Dim minDate = Date.Today
        Dim maxDate = Date.Today.AddMonths(3)

        For Each t As TaskItem In project.Tasks
            If t.StartDate.HasValue AndAlso t.StartDate.Value < minDate Then
                minDate = t.StartDate.Value
            End If
            If t.DueDate.HasValue AndAlso t.DueDate.Value > maxDate Then
                maxDate = t.DueDate.Value
            End If
        Next

        For Each p As Phase In project.Phases
            If p.StartDate.HasValue AndAlso p.StartDate.Value < minDate Then
                minDate = p.StartDate.Value
            End If
            If p.EndDate.HasValue AndAlso p.EndDate.Value > maxDate Then
                maxDate = p.EndDate.Value
            End If
        Next

        For Each m As Milestone In project.Milestones
            If m.TargetDate < minDate Then minDate = m.TargetDate
            If m.TargetDate > maxDate Then maxDate = m.TargetDate
        Next

        ' Padded by 7 days before and 14 after, e.g. earliest date day 0 and latest day 100 give a
        ' span from day −7 to day 114.
        _scaleHelper.StartDate = minDate.AddDays(-7)
        _scaleHelper.EndDate = maxDate.AddDays(14)
    End Sub

    Private Sub RebuildLayout()
        ' Order matters: Rows must exist before milestones (which use the row count), arrows
        ' (which look up rows by task ID) and critical-path marking (which flags rows).
        If Not _projectService.IsProjectLoaded Then Return
        Dim project = _projectService.CurrentProject

        ' Both values are read from the helper at its current span, mode and zoom.
        TotalWidth = _scaleHelper.TotalWidth
        TodayX = _scaleHelper.DateToX(_todayDate)

        BuildRows(project)
        BuildMilestones(project)
        BuildTickMarks()
        BuildDependencyArrows(project)

        If _showCriticalPath Then
            ComputeCriticalPath(project)
        End If
    End Sub

    Private Sub BuildRows(project As Project)
        Dim newRows As New ObservableCollection(Of GanttRowItem)

        ' Phases appear in SortOrder, each phase row followed by its dated tasks in start-date
        ' order.
        Dim sortedPhases = project.Phases.OrderBy(Function(p) p.SortOrder).ToList()

        For Each phase In sortedPhases
            ' Tasks missing either date get no row, and therefore no bar, arrow or critical-path
            ' flag.
            Dim taskGroup = project.Tasks.
                Where(Function(t) t.PhaseId = phase.Id AndAlso t.StartDate.HasValue AndAlso t.DueDate.HasValue).
                OrderBy(Function(t) t.StartDate.Value).
                ToList()

            ' Phase summary bar: spans from earliest task start to latest task end
            Dim phaseBarX As Double = 0
            ' The phase's own dates win; otherwise the bar spans its dated tasks; a phase with
            ' neither keeps X 0 and width 0, widened to the 2 px minimum.
            Dim phaseBarWidth As Double = 0
            If phase.StartDate.HasValue AndAlso phase.EndDate.HasValue Then
                phaseBarX = _scaleHelper.DateToX(phase.StartDate.Value)
                phaseBarWidth = _scaleHelper.DateToX(phase.EndDate.Value) - phaseBarX
            ElseIf taskGroup.Count > 0 Then
                ' Earliest start and latest due may come from different tasks, e.g. tasks on days
                ' 5–10 and 8–20 give a bar from day 5 to day 20.
                Dim earliestStart = taskGroup.Min(Function(t) t.StartDate.Value)
                Dim latestEnd = taskGroup.Max(Function(t) t.DueDate.Value)
                phaseBarX = _scaleHelper.DateToX(earliestStart)
                phaseBarWidth = _scaleHelper.DateToX(latestEnd) - phaseBarX
            End If

            ' Phase rows are given no RowIndex or TaskId here.
            newRows.Add(New GanttRowItem With {
                .Label = phase.Name,
                .BarX = phaseBarX,
                .BarWidth = Math.Max(phaseBarWidth, 2.0),
                .BarColor = phase.Color,
                .IsPhaseRow = True,
                .ProgressPercent = 0,
                .AssigneeName = String.Empty,
                .StatusText = String.Empty
            })

            For Each task In taskGroup
                Dim barX = _scaleHelper.DateToX(task.StartDate.Value)
                ' A due date on or before the start gives width 0 or less, which the Math.Max
                ' below turns into a 2 px bar.
                Dim barWidth = _scaleHelper.DateToX(task.DueDate.Value) - barX

                ' Derive assignee name from AssigneeIds first element
                Dim assigneeName = String.Empty
                ' Only the first assignee is shown; an ID with no matching person leaves the name
                ' empty.
                If task.AssigneeIds IsNot Nothing AndAlso task.AssigneeIds.Count > 0 Then
                    Dim person = project.People.FirstOrDefault(Function(p) p.Id = task.AssigneeIds(0))
                    If person IsNot Nothing Then
                        assigneeName = $"{person.FirstName} {person.LastName}"
                    End If
                End If

                ' RowIndex is the count before Add, i.e. this row's own position counting phase
                ' rows; arrows derive their Y offsets from it.
                newRows.Add(New GanttRowItem With {
                    .Label = task.Title,
                    .BarX = barX,
                    .BarWidth = Math.Max(barWidth, 2.0),
                    .BarColor = If(phase.Color, "#CBA6F7"),
                    .IsPhaseRow = False,
                    .IsTaskMilestone = task.IsMilestone,
                    .ProgressPercent = task.SubTaskProgressPercent,
                    .AssigneeName = assigneeName,
                    .StatusText = task.Status.ToString(),
                    .TaskId = task.Id,
                    .Task = task,
                    .RowIndex = newRows.Count
                })
            Next
        Next

        ' Tasks with an empty PhaseId are grouped under a closing Unassigned header.
        Dim unassigned = project.Tasks.
            Where(Function(t) t.PhaseId = Guid.Empty AndAlso t.StartDate.HasValue AndAlso t.DueDate.HasValue).
            OrderBy(Function(t) t.StartDate.Value).
            ToList()

        If unassigned.Count > 0 Then
            ' Unlike phase rows, this header gets no 2 px minimum width.
            newRows.Add(New GanttRowItem With {
                .Label = "Unassigned",
                .BarX = 0,
                .BarWidth = 0,
                .BarColor = "#585B70",
                .IsPhaseRow = True,
                .ProgressPercent = 0,
                .AssigneeName = String.Empty,
                .StatusText = String.Empty
            })

            For Each task In unassigned
                Dim barX = _scaleHelper.DateToX(task.StartDate.Value)
                Dim barWidth = _scaleHelper.DateToX(task.DueDate.Value) - barX

                ' Unassigned tasks share the header's fixed colour and never show an assignee
                ' name.
                newRows.Add(New GanttRowItem With {
                    .Label = task.Title,
                    .BarX = barX,
                    .BarWidth = Math.Max(barWidth, 2.0),
                    .BarColor = "#585B70",
                    .IsPhaseRow = False,
                    .IsTaskMilestone = task.IsMilestone,
                    .ProgressPercent = task.SubTaskProgressPercent,
                    .AssigneeName = String.Empty,
                    .StatusText = task.Status.ToString(),
                    .TaskId = task.Id,
                    .Task = task,
                    .RowIndex = newRows.Count
                })
            Next
        End If

        ' Assigned through the setter so the new collection replaces the old one in one step.
        Rows = newRows
    End Sub

    Private Sub BuildMilestones(project As Project)
        Dim items As New ObservableCollection(Of GanttMilestoneItem)

        ' Calculate Y position after all rows
        Dim rowTop As Integer = Rows.Count * 32

        ' Every milestone sits on one shared row below the last Gantt row; with 10 rows at 32 px
        ' each, its Y is 320.
        For Each m In project.Milestones
            items.Add(New GanttMilestoneItem With {
                .Name = m.Name,
                .X = _scaleHelper.DateToX(m.TargetDate),
                .Y = rowTop,
                .IsCompleted = m.IsCompleted,
                .Color = m.Color
            })
        Next

        MilestoneRows = items
        MilestoneRowTop = rowTop
    End Sub

    Private Sub BuildTickMarks()
        Dim ticks As New ObservableCollection(Of GanttTickMark)
        ' Minor ticks: one per date the helper yields, each at its X offset with the helper's
        ' label.
        For Each d In _scaleHelper.GetTickDates()
            ticks.Add(New GanttTickMark With {
                .X = _scaleHelper.DateToX(d),
                .Label = _scaleHelper.GetTickLabel(d)
            })
        Next
        TickMarks = ticks

        Dim majorTicks As New ObservableCollection(Of GanttTickMark)
        For Each d In _scaleHelper.GetMajorTickDates()
            ' Calculate span to next major tick for non-truncated label
            Dim nextMajorX As Double = 100 ' default fallback
            ' Finds the next later major tick; DefaultIfEmpty(d) returns d for the last one, which
            ' fails the check below and keeps the 100 px fallback.
            Dim nextDate = _scaleHelper.GetMajorTickDates().
                Where(Function(dt) dt > d).
                DefaultIfEmpty(d).
                First()
            If nextDate > d Then
                ' Example: major ticks at X 0, 120 and 240 get widths 120, 120 and 100.
                nextMajorX = _scaleHelper.DateToX(nextDate) - _scaleHelper.DateToX(d)
            End If
            majorTicks.Add(New GanttTickMark With {
                .X = _scaleHelper.DateToX(d),
                .Label = _scaleHelper.GetMajorTickLabel(d),
                .Width = nextMajorX
            })
        Next
        MajorTickMarks = majorTicks
    End Sub

    ''' <summary>
    ''' Recomputes the date range and rebuilds all layout from the current project state.
    ''' </summary>
    Public Sub RefreshGantt()
        ' Unlike a layout-only rebuild, this also re-derives the date span, so it is the call to
        ' use after project dates change.
        If Not _projectService.IsProjectLoaded Then Return
        ComputeDateRange(_projectService.CurrentProject)
        RebuildLayout()
    End Sub

    ' ---------- Dependency Arrows ----------

    ''' <summary>
    ''' Builds polyline arrows for task dependency relationships.
    ''' Uses a dictionary lookup from task ID to row for efficient resolution.
    ''' Arrows route from the end of the predecessor bar to the start of the dependent bar,
    ''' going right, then vertically, then across to the dependent bar.
    ''' </summary>
    Private Sub BuildDependencyArrows(project As Project)
        Dim arrows As New ObservableCollection(Of GanttDependencyArrow)

        ' When hidden, an empty collection still replaces the old arrows so none linger in the
        ' view.
        If Not _showDependencies Then
            DependencyArrows = arrows
            Return
        End If

        ' Build ID-to-row dictionary for O(1) lookup
        Dim taskRowMap As New Dictionary(Of Guid, GanttRowItem)
        ' Only task rows with a non-empty ID are keyed; a duplicate ID keeps the later row.
        For Each row In Rows
            If Not row.IsPhaseRow AndAlso row.TaskId <> Guid.Empty Then
                taskRowMap(row.TaskId) = row
            End If
        Next

        ' Build arrows for each task's dependencies
        For Each task In project.Tasks
            ' A dependency involving an undated task is skipped at one of the lookups, since such
            ' tasks have no row.
            If task.DependencyIds Is Nothing Then Continue For

            Dim dependentRow As GanttRowItem = Nothing
            If Not taskRowMap.TryGetValue(task.Id, dependentRow) Then Continue For

            For Each depId In task.DependencyIds
                Dim predecessorRow As GanttRowItem = Nothing
                If Not taskRowMap.TryGetValue(depId, predecessorRow) Then Continue For

                Dim rowH = 32.0
                ' Starts at the right end of the predecessor bar and ends at the left edge of the
                ' dependent bar, both at row mid-height with 32 px rows. Example: predecessor X
                ' 100, width 50, row 1 and dependent X 220, row 3 give M 150,48 L 160,48 L 160,112
                ' L 220,112.
                Dim sx = predecessorRow.BarX + predecessorRow.BarWidth
                Dim sy = predecessorRow.RowIndex * rowH + rowH / 2
                Dim dx = dependentRow.BarX
                Dim dy = dependentRow.RowIndex * rowH + rowH / 2

                ' Polyline path: right -> down/up -> across
                Dim rv As Double = sx + 10 ' Right vertical offset
                ' Path data needs a decimal point whatever the user's number format.
                Dim pathData = FormattableString.Invariant($"M {sx},{sy} L {rv},{sy} L {rv},{dy} L {dx},{dy}")

                arrows.Add(New GanttDependencyArrow With {
                    .Data = pathData
                })
            Next
        Next

        DependencyArrows = arrows
    End Sub

    ' ---------- Critical Path ----------

    ''' <summary>
    ''' Computes the critical path (longest duration chain through dependencies)
    ''' and marks affected rows with IsCriticalPath = True.
    ''' </summary>
    Private Sub ComputeCriticalPath(project As Project)
        ' Build dictionary of all task items by ID for quick lookup
        Dim taskMap As New Dictionary(Of Guid, TaskItem)
        ' A duplicate task ID keeps the later task.
        For Each task In project.Tasks
            taskMap(task.Id) = task
        Next

        ' Memoization: longest path to end (in days) for each task
        Dim longestPath As New Dictionary(Of Guid, Double)
        ' Holds the tasks on the current recursion path, whereas longestPath holds finished
        ' results.
        Dim visited As New HashSet(Of Guid)

        For Each task In project.Tasks
            ' Every task is computed, including undated ones, which count as one day each.
            ComputePathLength(task.Id, taskMap, longestPath, visited)
        Next

        ' Find the maximum path length
        Dim maxLength = If(longestPath.Count > 0, longestPath.Values.Max(), 0.0)

        ' Find all tasks with the globally maximum longest path: these end the critical path
        ' chains. Each chain is marked by walking back from its last task through the predecessor
        ' whose chain gives that task its length.
        Dim criticalTasks As New HashSet(Of Guid)
        ' With no tasks, or only zero-length results, nothing is marked and every row is cleared
        ' below.
        If maxLength > 0 Then
            For Each pair In longestPath
                If pair.Value = maxLength Then
                    Dim current = pair.Key
                    ' Add returns False for a task already marked, which also ends a walk at a cycle.
                    While criticalTasks.Add(current)
                        ' Only predecessors with a positive recorded length are followed, taking
                        ' the longest; e.g. if B (8 days) depends on A (3) and C (1), the walk
                        ' marks B then A.
                        Dim predecessors = If(taskMap(current).DependencyIds, New List(Of Guid)()).
                            Where(Function(id) longestPath.ContainsKey(id) AndAlso longestPath(id) > 0).ToList()
                        If predecessors.Count = 0 Then Exit While
                        ' OrderByDescending is stable, so on a tie the dependency listed first is
                        ' followed.
                        current = predecessors.OrderByDescending(Function(id) longestPath(id)).First()
                    End While
                End If
            Next
        End If

        ' Mark affected rows
        For Each row In Rows
            ' Set both ways, so phase rows and tasks off the path are flagged False.
            row.IsCriticalPath = criticalTasks.Contains(row.TaskId)
        Next
    End Sub

    ''' <summary>
    ''' Computes the longest path duration (in days) ending at the given task's due date.
    ''' Uses memoization via longestPath dictionary.
    ''' </summary>
    Private Function ComputePathLength(taskId As Guid, taskMap As Dictionary(Of Guid, TaskItem),
                                        longestPath As Dictionary(Of Guid, Double), visited As HashSet(Of Guid)) As Double
        ' A stored result is returned at once, so each task is fully computed at most once per
        ' ComputeCriticalPath call.
        If longestPath.ContainsKey(taskId) Then Return longestPath(taskId)
        ' A dependency ID with no matching task contributes 0 and is not stored.
        If Not taskMap.ContainsKey(taskId) Then Return 0
        ' A task reached again while still on the current path adds nothing, so the recursion
        ' stops there instead of looping.
        If visited.Contains(taskId) Then Return 0 ' cycle guard

        visited.Add(taskId)
        Dim task = taskMap(taskId)

        ' Compute duration of this task in days
        Dim duration As Double = 1.0 ' default 1 day for tasks without dates
        If task.StartDate.HasValue AndAlso task.DueDate.HasValue Then
            ' Durations are fractional days from the date difference, e.g. start day 2 to due day
            ' 5 gives 3.0; equal dates give 0.
            duration = (task.DueDate.Value - task.StartDate.Value).TotalDays
        End If

        ' Find maximum path length among dependencies
        Dim maxPredecessor As Double = 0.0
        If task.DependencyIds IsNot Nothing Then
            For Each depId In task.DependencyIds
                Dim depLength = ComputePathLength(depId, taskMap, longestPath, visited)
                If depLength > maxPredecessor Then maxPredecessor = depLength
            Next
        End If

        ' Length is the longest predecessor chain plus this task's own days, e.g. A = 3 and B,
        ' depending on A and lasting 5 days, gives 8.
        Dim totalLength = maxPredecessor + duration
        longestPath(taskId) = totalLength
        ' Removed after finishing so a task reached again through a separate branch is not taken
        ' for a cycle.
        visited.Remove(taskId)
        Return totalLength
    End Function

    ' ---------- Reschedule Task ----------

    Private Sub OnRescheduleTask(param As Object)
        ' Ignores calls without a loaded project, a parameter that is not RescheduleArgs, or an ID
        ' matching no task.
        If param Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

        Dim args = TryCast(param, RescheduleArgs)
        If args Is Nothing Then Return

        Dim project = _projectService.CurrentProject
        Dim task = project.Tasks.FirstOrDefault(Function(t) t.Id = args.TaskId)
        If task Is Nothing Then Return

        ' Update dates
        task.StartDate = args.NewStartDate
        ' Dates are written to the task in the project itself, then the project is marked
        ' modified.
        task.DueDate = args.NewEndDate

        ' Mark project modified
        _projectService.MarkDirty()

        ' The date range is recomputed too, so a bar moved past the old range is drawn at its
        ' new dates rather than pinned at the edge.
        RefreshGantt()
    End Sub

    ''' <summary>Converts an X offset in the chart to its date, for a bar dragged in the view.</summary>
    Public Function XToDate(x As Double) As Date
        ' Uses the helper's current span, scale and zoom, so it matches the X offsets of the
        ' latest layout.
        Return _scaleHelper.XToDate(x)
    End Function

    ' ---------- Export PNG ----------

    Private _exportPngRequested As Boolean
    ''' <summary>
    ''' Pulsed by OnExportPng like ScrollToTodayRequested, so a listener must react to the change to
    ''' True.
    ''' </summary>
    Public Property ExportPngRequested As Boolean
        Get
            Return _exportPngRequested
        End Get
        Set(value As Boolean)
            SetProperty(_exportPngRequested, value, "ExportPngRequested")
        End Set
    End Property

    Private Sub OnExportPng(param As Object)
        ' The command parameter is not used; only the True-then-False pulse is raised.
        ExportPngRequested = True
        ExportPngRequested = False
    End Sub

End Class

End Namespace
