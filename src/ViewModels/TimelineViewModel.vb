' Builds the layout data for a project timeline view: phase bars, milestone markers, date ticks, a
' today line and a sorted milestone list, all in canvas coordinates. Refresh is where all of these
' are recomputed. It reads the project from the project service, maps each date linearly onto a
' width of 800 times the zoom level, and replaces each bound collection as a whole. The
' constructor, each zoom change and each milestone command end by calling Refresh, and commands
' that alter the project call MarkDirty first. Refresh can itself change milestones, because it
' syncs the completion of milestones that have linked tasks.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
    Public Class TimelineViewModel
        Inherits ViewModelBase

        ''' <summary>
        ''' Supplies the loaded project and dirty tracking; milestone changes are made on its
        ''' CurrentProject and then flagged with MarkDirty.
        ''' </summary>
        Private ReadOnly _projectService As IProjectService
        ''' <summary>
        ''' Used for the delete confirmation and the milestone editor, whose Boolean results decide
        ''' whether anything changes.
        ''' </summary>
        Private ReadOnly _dialogService As IDialogService

        ' Layout constants
        Private Const BaseTimelineWidth As Double = 800.0
        ''' <summary>
        ''' Only the starting value of CanvasHeight; once a project is loaded, Refresh replaces it
        ''' with a height derived from the number of phase rows, while with no project Refresh
        ''' leaves the height untouched.
        ''' </summary>
        Private Const CanvasFixedHeight As Double = 160.0
        Private Const PhaseRowHeight As Double = 30.0
        ''' <summary>
        ''' Top band reserved for the date tick labels; phase rows start directly below it.
        ''' </summary>
        Private Const DateHeaderHeight As Double = 24.0
        Private Const MilestoneRowHeight As Double = 22.0

        Private _phaseBars As ObservableCollection(Of PhaseBarItem)
        Private _milestoneMarkers As ObservableCollection(Of MilestoneMarkerItem)
        Private _milestones As ObservableCollection(Of MilestoneDisplayItem)
        Private _todayX As Double
        Private _milestoneRowTop As Double
        Private _canvasHeight As Double = CanvasFixedHeight
        Private _timelineContentWidth As Double = BaseTimelineWidth
        ''' <summary>
        ''' Kept between 0.5 and 4.0 by the zoom commands and ZoomToFit; set to 1.0 in the
        ''' constructor before the first Refresh.
        ''' </summary>
        Private _zoomLevel As Double
        Private _dateTicks As ObservableCollection(Of DateTickItem)
        Private _nextMilestoneName As String = String.Empty
        Private _daysUntilNextMilestone As Integer
        Private _hasNextMilestone As Boolean

        ' Selected milestone (set on navigation)
        Private _selectedMilestone As MilestoneDisplayItem

        ''' <summary>
        ''' Selects the milestone whose Id equals a Guid parameter and ignores any other parameter.
        ''' The search runs over the Milestones list that Refresh has already built, and when
        ''' nothing matches, SelectedMilestone becomes Nothing.
        ''' </summary>
        Public Overrides Sub OnNavigatedTo(parameter As Object)
            If TypeOf parameter Is Guid Then
                Me.SelectedMilestone = Milestones.FirstOrDefault(Function(m) m.Milestone.Id = CType(parameter, Guid))
            End If
        End Sub

        ''' <summary>
        ''' All four collections exist before Refresh runs, and the zoom must be set first because
        ''' every x position Refresh computes is scaled by it.
        ''' </summary>
        Public Sub New(projectService As IProjectService, dialogService As IDialogService)
            _projectService = projectService
            _dialogService = dialogService
            _phaseBars = New ObservableCollection(Of PhaseBarItem)
            _milestoneMarkers = New ObservableCollection(Of MilestoneMarkerItem)
            _milestones = New ObservableCollection(Of MilestoneDisplayItem)
            _dateTicks = New ObservableCollection(Of DateTickItem)

            _zoomLevel = 1.0

            Refresh()
        End Sub

        ''' <summary>
        ''' Refresh replaces these layout collections rather than editing them in place, so the
        ''' setter's change notification is what makes the view rebind.
        ''' </summary>
        Public Property PhaseBars As ObservableCollection(Of PhaseBarItem)
            Get
                Return _phaseBars
            End Get
            Set(value As ObservableCollection(Of PhaseBarItem))
                SetProperty(_phaseBars, value, NameOf(PhaseBars))
            End Set
        End Property

        Public Property MilestoneMarkers As ObservableCollection(Of MilestoneMarkerItem)
            Get
                Return _milestoneMarkers
            End Get
            Set(value As ObservableCollection(Of MilestoneMarkerItem))
                SetProperty(_milestoneMarkers, value, NameOf(MilestoneMarkers))
            End Set
        End Property

        Public Property Milestones As ObservableCollection(Of MilestoneDisplayItem)
            Get
                Return _milestones
            End Get
            Set(value As ObservableCollection(Of MilestoneDisplayItem))
                SetProperty(_milestones, value, NameOf(Milestones))
            End Set
        End Property

        Public Property TodayX As Double
            Get
                Return _todayX
            End Get
            Set(value As Double)
                SetProperty(_todayX, value, NameOf(TodayX))
            End Set
        End Property

        Public Property MilestoneRowTop As Double
            Get
                Return _milestoneRowTop
            End Get
            Set(value As Double)
                SetProperty(_milestoneRowTop, value, NameOf(MilestoneRowTop))
            End Set
        End Property

        Public Property CanvasHeight As Double
            Get
                Return _canvasHeight
            End Get
            Set(value As Double)
                SetProperty(_canvasHeight, value, NameOf(CanvasHeight))
            End Set
        End Property

        Public Property TimelineContentWidth As Double
            Get
                Return _timelineContentWidth
            End Get
            Set(value As Double)
                SetProperty(_timelineContentWidth, value, NameOf(TimelineContentWidth))
            End Set
        End Property

        ''' <summary>
        ''' Changing the zoom rebuilds the whole layout; Refresh runs only when SetProperty reports
        ''' a change, so assigning the current value again does nothing.
        ''' </summary>
        Public Property ZoomLevel As Double
            Get
                Return _zoomLevel
            End Get
            Set(value As Double)
                If SetProperty(_zoomLevel, value, NameOf(ZoomLevel)) Then
                    Refresh()
                End If
            End Set
        End Property

        Public Property DateTicks As ObservableCollection(Of DateTickItem)
            Get
                Return _dateTicks
            End Get
            Set(value As ObservableCollection(Of DateTickItem))
                SetProperty(_dateTicks, value, NameOf(DateTicks))
            End Set
        End Property

        Public Property NextMilestoneName As String
            Get
                Return _nextMilestoneName
            End Get
            Set(value As String)
                SetProperty(_nextMilestoneName, value, NameOf(NextMilestoneName))
            End Set
        End Property

        Public Property DaysUntilNextMilestone As Integer
            Get
                Return _daysUntilNextMilestone
            End Get
            Set(value As Integer)
                SetProperty(_daysUntilNextMilestone, value, NameOf(DaysUntilNextMilestone))
            End Set
        End Property

        Public Property HasNextMilestone As Boolean
            Get
                Return _hasNextMilestone
            End Get
            Set(value As Boolean)
                SetProperty(_hasNextMilestone, value, NameOf(HasNextMilestone))
            End Set
        End Property

        Public Property SelectedMilestone As MilestoneDisplayItem
            Get
                Return _selectedMilestone
            End Get
            Set(value As MilestoneDisplayItem)
                SetProperty(_selectedMilestone, value, NameOf(SelectedMilestone))
            End Set
        End Property

        Public ReadOnly Property ZoomInCommand As RelayCommand
            Get
                If _zoomInCommand Is Nothing Then
                    _zoomInCommand = New RelayCommand(
                        Sub(param)
                            ' Steps up by 0.25 with a ceiling of 4.0, e.g. 3.9 left by ZoomToFit
                            ' becomes 4.0 rather than 4.15; the can-execute check disables the
                            ' command once 4.0 is reached.
                            ZoomLevel = Math.Min(_zoomLevel + 0.25, 4.0)
                        End Sub,
                        Function(param) _zoomLevel < 4.0)
                End If
                Return _zoomInCommand
            End Get
        End Property
        Private _zoomInCommand As RelayCommand

        Public ReadOnly Property ZoomOutCommand As RelayCommand
            Get
                If _zoomOutCommand Is Nothing Then
                    _zoomOutCommand = New RelayCommand(
                        Sub(param)
                            ' Mirror of zoom in: steps down by 0.25 with a floor of 0.5, e.g. 0.6
                            ' becomes 0.5.
                            ZoomLevel = Math.Max(_zoomLevel - 0.25, 0.5)
                        End Sub,
                        Function(param) _zoomLevel > 0.5)
                End If
                Return _zoomOutCommand
            End Get
        End Property
        Private _zoomOutCommand As RelayCommand

        Public ReadOnly Property ScrollToTodayCommand As RelayCommand
            Get
                If _scrollToTodayCommand Is Nothing Then
                    _scrollToTodayCommand = New RelayCommand(
                        Sub(param)
                            ' Raises a change notification for TodayX without changing its value,
                            ' so anything listening for TodayX is told again even though the
                            ' position is the same.
                            OnPropertyChanged(NameOf(TodayX))
                        End Sub, Nothing)
                End If
                Return _scrollToTodayCommand
            End Get
        End Property
        Private _scrollToTodayCommand As RelayCommand

        ''' <summary>
        ''' Sets zoom so the full date range fits within the given viewport width.
        ''' </summary>
        Public Sub ZoomToFit(viewportWidth As Double)
            ' Content width is 800 times the zoom whatever dates the project spans, so fitting
            ' depends only on the viewport width.
            If viewportWidth <= 0 Then Return
            ' Subtract a small margin so content isn't flush against the edge
            Const margin As Integer = 64
            Dim availableWidth = viewportWidth - margin
            If availableWidth <= 0 Then Return
            ' TimelineContentWidth = BaseTimelineWidth * ZoomLevel (from Refresh).
            ' Solve for ZoomLevel: ZoomLevel = availableWidth / BaseTimelineWidth
            Dim newZoom = availableWidth / BaseTimelineWidth
            ' Example: a 1000-wide viewport leaves 936, giving zoom 1.17; a 300-wide viewport
            ' gives 0.295, which is raised to 0.5, so the content is wider than the viewport.
            newZoom = Math.Max(0.5, Math.Min(newZoom, 4.0))
            ZoomLevel = newZoom ' Setter triggers Refresh()
        End Sub

        Public ReadOnly Property AddMilestoneCommand As RelayCommand
            Get
                If _addMilestoneCommand Is Nothing Then
                    ' Created on first read, like each command here, so every later read returns
                    ' the same instance.
                    _addMilestoneCommand = New RelayCommand(
                        Sub(param)
                            OnAddMilestone()
                        End Sub, Nothing)
                End If
                Return _addMilestoneCommand
            End Get
        End Property
        Private _addMilestoneCommand As RelayCommand

        Public ReadOnly Property DeleteMilestoneCommand As RelayCommand
            Get
                If _deleteMilestoneCommand Is Nothing Then
                    _deleteMilestoneCommand = New RelayCommand(
                        Sub(param)
                            ' Delete, edit and toggle accept either a display item or a raw
                            ' Milestone; any other parameter resolves to Nothing and the command
                            ' does nothing.
                            Dim ms = GetMilestoneFromParam(param)
                            If ms IsNot Nothing Then OnDeleteMilestone(ms)
                        End Sub, Nothing)
                End If
                Return _deleteMilestoneCommand
            End Get
        End Property
        Private _deleteMilestoneCommand As RelayCommand

        Public ReadOnly Property EditMilestoneCommand As RelayCommand
            Get
                If _editMilestoneCommand Is Nothing Then
                    _editMilestoneCommand = New RelayCommand(
                        Sub(param)
                            Dim ms = GetMilestoneFromParam(param)
                            If ms IsNot Nothing Then OnEditMilestone(ms)
                        End Sub, Nothing)
                End If
                Return _editMilestoneCommand
            End Get
        End Property
        Private _editMilestoneCommand As RelayCommand

        Public ReadOnly Property ToggleMilestoneCompleteCommand As RelayCommand
            Get
                If _toggleMilestoneCompleteCommand Is Nothing Then
                    _toggleMilestoneCompleteCommand = New RelayCommand(
                        Sub(param)
                            Dim ms = GetMilestoneFromParam(param)
                            If ms IsNot Nothing Then OnToggleComplete(ms)
                        End Sub, Nothing)
                End If
                Return _toggleMilestoneCompleteCommand
            End Get
        End Property
        Private _toggleMilestoneCompleteCommand As RelayCommand

        ''' <summary>
        ''' Extracts the Milestone from the command parameter,
        ''' which may be a MilestoneDisplayItem or a Milestone.
        ''' </summary>
        Private Function GetMilestoneFromParam(param As Object) As Milestone
            ' Display items are checked first; a parameter of any other type yields Nothing from
            ' the final TryCast.
            Dim item = TryCast(param, MilestoneDisplayItem)
            If item IsNot Nothing Then Return item.Milestone
            Return TryCast(param, Milestone)
        End Function

        Private Sub OnAddMilestone()
            ' With no project loaded there is no milestone list to add to, so the command returns
            ' without change.
            If Not _projectService.IsProjectLoaded Then Return

            ' The new milestone is due two weeks from today; Refresh widens the date range to
            ' include it, so it appears on the timeline.
            Dim newMilestone As New Milestone With {
                .Name = "New Milestone",
                .TargetDate = Date.Today.AddDays(14)
            }
            _projectService.CurrentProject.Milestones.Add(newMilestone)
            _projectService.MarkDirty()
            Refresh()
        End Sub

        Private Sub OnDeleteMilestone(m As Milestone)
            ' Declining the confirmation leaves the project untouched and skips MarkDirty and
            ' Refresh.
            If Not _dialogService.ShowConfirmation("Delete Milestone", $"Delete milestone ""{m.Name}""?") Then Return

            _projectService.CurrentProject.Milestones.Remove(m)
            _projectService.MarkDirty()
            Refresh()
        End Sub

        Private Sub OnEditMilestone(m As Milestone)
            ' With no current project the editor still receives an empty task collection rather
            ' than Nothing.
            Dim allTasks = If(_projectService.CurrentProject?.Tasks, New ObservableCollection(Of TaskItem)())
            ' The project is marked dirty and the layout rebuilt only when the editor returns
            ' True.
            If _dialogService.ShowMilestoneEditor(m, allTasks) Then
                _projectService.MarkDirty()
                Refresh()
            End If
        End Sub

        Private Sub OnToggleComplete(m As Milestone)
            ' Flips completion and keeps CompletedDate in step: today when completing, cleared
            ' when reopening. For a milestone with linked tasks, the following Refresh recomputes
            ' IsCompleted from those tasks, so the toggled value lasts only if it agrees with
            ' their status.
            m.IsCompleted = Not m.IsCompleted
            m.CompletedDate = If(m.IsCompleted, CType(Date.Today, Date?), Nothing)
            _projectService.MarkDirty()
            Refresh()
        End Sub

        Private Sub Refresh()
            ' Without a project every collection is emptied and HasNextMilestone cleared; the
            ' geometry properties keep their last values.
            If Not _projectService.IsProjectLoaded Then
                PhaseBars = New ObservableCollection(Of PhaseBarItem)()
                MilestoneMarkers = New ObservableCollection(Of MilestoneMarkerItem)()
                Milestones = New ObservableCollection(Of MilestoneDisplayItem)()
                DateTicks = New ObservableCollection(Of DateTickItem)()
                HasNextMilestone = False
                Return
            End If

            Dim currentProject = _projectService.CurrentProject
            ' Width depends only on zoom: at 1.0 every timeline is 800 wide and at 2.0 it is 1600,
            ' however many days it covers.
            Dim timelineWidth = BaseTimelineWidth * _zoomLevel

            ' Compute date range from phases, milestones, and task milestones
            Dim minDate = Date.Today
            ' The range starts at today through three months ahead and only ever widens, so today
            ' always lies inside it.
            Dim maxDate = Date.Today.AddMonths(3)

            For Each phaseItem In currentProject.Phases
                If phaseItem.StartDate.HasValue AndAlso phaseItem.StartDate.Value < minDate Then minDate = phaseItem.StartDate.Value
                If phaseItem.EndDate.HasValue AndAlso phaseItem.EndDate.Value > maxDate Then maxDate = phaseItem.EndDate.Value
            Next

            For Each ms As Milestone In currentProject.Milestones
                If ms.TargetDate < minDate Then minDate = ms.TargetDate
                If ms.TargetDate > maxDate Then maxDate = ms.TargetDate
            Next

            ' Also extend range for task-linked milestones (Tasks with IsMilestone=True)
            For Each milestoneTask In currentProject.Tasks.Where(Function(t) t.IsMilestone AndAlso t.DueDate.HasValue)
                ' Task milestones without a due date are filtered out above, so they do not affect
                ' the range.
                If milestoneTask.DueDate.Value < minDate Then minDate = milestoneTask.DueDate.Value
                If milestoneTask.DueDate.Value > maxDate Then maxDate = milestoneTask.DueDate.Value
            Next

            ' Add padding
            minDate = minDate.AddDays(-7)
            ' Seven days on each side keep the earliest and latest items off the edges; with the
            ' starting range this makes totalDays at least about 103, so ticks are weekly or
            ' wider.
            maxDate = maxDate.AddDays(7)

            Dim totalDays = (maxDate - minDate).TotalDays
            ' Guards the divisions below against a zero or negative span.
            If totalDays <= 0 Then totalDays = 1

            TimelineContentWidth = timelineWidth

            ' Build phase bars
            Dim phaseBarsList As New ObservableCollection(Of PhaseBarItem)()
            Dim rowIndex As Integer = 0
            ' Bars stack one per row in SortOrder order; the bar in row n has Y = 24 + n * 30.
            For Each phaseItem In currentProject.Phases.OrderBy(Function(p) p.SortOrder)
                ' Phases lacking either date get no bar and use no row, so the rows stay
                ' contiguous.
                If phaseItem.StartDate.HasValue AndAlso phaseItem.EndDate.HasValue Then
                    ' Each x is the date's fraction of the range times the width. Example: with a
                    ' 200-day range at zoom 1.0, a phase starting 50 days after minDate sits at 50
                    ' / 200 * 800 = 200, and a 25-day phase is 100 wide.
                    Dim xPos = ((phaseItem.StartDate.Value - minDate).TotalDays / totalDays) * timelineWidth
                    Dim barWidth = ((phaseItem.EndDate.Value - phaseItem.StartDate.Value).TotalDays / totalDays) * timelineWidth
                    ' Zero-length or very short phases are widened to 4 so they stay visible.
                    If barWidth < 4 Then barWidth = 4

                    phaseBarsList.Add(New PhaseBarItem With {
                        .Name = phaseItem.Name,
                        .X = xPos,
                        .Width = barWidth,
                        .Y = DateHeaderHeight + (rowIndex * PhaseRowHeight),
                        .Color = phaseItem.Color
                    })
                    rowIndex += 1
                End If
            Next
            PhaseBars = phaseBarsList

            ' Milestone row positioned below lowest phase bar
            Dim rowTop = DateHeaderHeight + (rowIndex * PhaseRowHeight) + 6
            MilestoneRowTop = rowTop

            ' Build milestone markers (from Milestones list + task-linked milestones)
            Dim markersList As New ObservableCollection(Of MilestoneMarkerItem)()
            For Each ms As Milestone In currentProject.Milestones
                ' Completion is synced with linked tasks before the marker reads IsCompleted, so a
                ' plain refresh can change the milestone and mark the project dirty.
                UpdateMilestoneCompletion(ms, currentProject)
                Dim xPos = ((ms.TargetDate - minDate).TotalDays / totalDays) * timelineWidth
                markersList.Add(New MilestoneMarkerItem With {
                    .Name = ms.Name,
                    .X = xPos,
                    .IsCompleted = ms.IsCompleted,
                    .Color = ms.Color,
                    .LinkedTaskCount = ms.LinkedTaskIds.Count,
                    .CompletedLinkedTaskCount = GetCompletedLinkedCount(ms, currentProject),
                    .MarkerY = 0
                })
            Next
            ' Add task-linked milestones (Tasks with IsMilestone=True)
            For Each milestoneTask In currentProject.Tasks.Where(Function(t) t.IsMilestone)
                ' Unlike the range scan, this includes task milestones with no due date, which are
                ' placed at today.
                Dim xPos = ((milestoneTask.DueDate.GetValueOrDefault(Date.Today) - minDate).TotalDays / totalDays) * timelineWidth
                ' Task milestones come after the regular milestones, are flagged IsTaskMilestone,
                ' count as completed only when their status is Done, and fall back to a fixed
                ' color when they have none.
                markersList.Add(New MilestoneMarkerItem With {
                    .Name = milestoneTask.Title,
                    .X = xPos,
                    .IsCompleted = milestoneTask.Status = TaskStatus.Done,
                    .Color = If(milestoneTask.Color, "#CBA6F7"),
                    .IsTaskMilestone = True,
                    .MarkerY = 0
                })
            Next
            MilestoneMarkers = markersList

            ' Canvas height below the milestone row
            CanvasHeight = rowTop + MilestoneRowHeight + 8

            ' Today line
            TodayX = ((Date.Today - minDate).TotalDays / totalDays) * timelineWidth

            ' Date ticks
            Dim dateTicksList As New ObservableCollection(Of DateTickItem)()
            ' Tick spacing follows the range length: over 365 days every 30 days, over 180 every
            ' 14, over 60 every 7, otherwise daily.
            Dim tickInterval = GetTickInterval(totalDays)
            ' Aligns the first tick to a day-of-year multiple of the interval: with interval 7 and
            ' minDate on day 40, 40 mod 7 = 5, so the first tick is 2 days later, on day 42. When
            ' minDate is already a multiple, a full interval is added, so no tick falls on
            ' minDate.
            Dim currentTick = minDate.AddDays(tickInterval - (minDate.DayOfYear Mod tickInterval))
            While currentTick < maxDate
                Dim tickX = ((currentTick - minDate).TotalDays / totalDays) * timelineWidth
                Dim tickLabel As String
                ' The 30-day interval shows month and year, the 14- and 7-day intervals show month
                ' and day, and daily ticks show only the day.
                If tickInterval >= 28 Then
                    tickLabel = currentTick.ToString("MMM yyyy")
                ElseIf tickInterval >= 7 Then
                    tickLabel = currentTick.ToString("MMM dd")
                Else
                    tickLabel = currentTick.ToString("dd")
                End If
                dateTicksList.Add(New DateTickItem With {
                    .X = tickX,
                    .Label = tickLabel
                })
                ' Ticks continue until they reach maxDate, which gets none.
                currentTick = currentTick.AddDays(tickInterval)
            End While
            DateTicks = dateTicksList

            ' Milestone list
            Dim milestonesList As New ObservableCollection(Of MilestoneDisplayItem)()
            ' Sorted by target date independently of marker order; each entry wraps the project's
            ' own Milestone, so edit, delete and toggle act on that object.
            For Each ms As Milestone In currentProject.Milestones.OrderBy(Function(m) m.TargetDate)
                Dim completed = GetCompletedLinkedCount(ms, currentProject)
                ' Progress text appears only when there are linked tasks, e.g. two of three done
                ' gives "2/3 done".
                milestonesList.Add(New MilestoneDisplayItem With {
                    .Milestone = ms,
                    .HasLinkedTasks = ms.LinkedTaskIds IsNot Nothing AndAlso ms.LinkedTaskIds.Count > 0,
                    .LinkedTasksProgress = If(ms.LinkedTaskIds IsNot Nothing AndAlso ms.LinkedTaskIds.Count > 0,
                        $"{completed}/{ms.LinkedTaskIds.Count} done",
                        String.Empty)
                })
            Next
            Milestones = milestonesList

            ' Picks the earliest target among incomplete milestones not yet past; one due today
            ' qualifies with 0 days. Task milestones are not considered.
            Dim nextMilestone = currentProject.Milestones.Where(Function(m) Not m.IsCompleted AndAlso Not (m.TargetDate < Date.Today)).OrderBy(Function(m) m.TargetDate).FirstOrDefault()
            If nextMilestone IsNot Nothing Then
                NextMilestoneName = nextMilestone.Name
                ' Whole days from today, e.g. a target ten days ahead gives 10.
                DaysUntilNextMilestone = CInt((nextMilestone.TargetDate - Date.Today).TotalDays)
                HasNextMilestone = True
            Else
                NextMilestoneName = String.Empty
                DaysUntilNextMilestone = 0
                HasNextMilestone = False
            End If
        End Sub

        ''' <summary>
        ''' Thresholds are strict: a span of exactly 365 days still yields 14.
        ''' </summary>
        Private Shared Function GetTickInterval(totalDays As Double) As Integer
            If totalDays > 365 Then Return 30
            If totalDays > 180 Then Return 14
            If totalDays > 60 Then Return 7
            Return 1
        End Function

        Private Sub UpdateMilestoneCompletion(target As Milestone, currentProject As Project)
            ' Milestones without links keep whatever completion was set by hand.
            If target.LinkedTaskIds Is Nothing OrElse target.LinkedTaskIds.Count = 0 Then Return

            ' Every linked id must resolve to a task whose status is Done; an id with no matching
            ' task counts as not done and keeps the milestone open.
            Dim allCompleted = target.LinkedTaskIds.All(
                Function(id)
                    Dim linkedTask = currentProject.Tasks.FirstOrDefault(Function(t) t.Id = id)
                    Return linkedTask IsNot Nothing AndAlso linkedTask.Status = TaskStatus.Done
                End Function)

            ' The milestone is written and MarkDirty called only when the state changes, so
            ' repeated refreshes with unchanged tasks mark nothing dirty.
            If allCompleted AndAlso Not target.IsCompleted Then
                target.IsCompleted = True
                target.CompletedDate = Date.Today
                _projectService.MarkDirty()
            ElseIf Not allCompleted AndAlso target.IsCompleted AndAlso target.LinkedTaskIds.Count > 0 Then
                target.IsCompleted = False
                target.CompletedDate = Nothing
                _projectService.MarkDirty()
            End If
        End Sub

        Private Function GetCompletedLinkedCount(target As Milestone, currentProject As Project) As Integer
            If target.LinkedTaskIds Is Nothing OrElse target.LinkedTaskIds.Count = 0 Then Return 0

            ' Counts linked ids that resolve to a Done task; ids with no matching task are not
            ' counted and a repeated id counts each time. Each id scans the task list, so the cost
            ' grows with links times tasks.
            Return target.LinkedTaskIds.Where(
                Function(id)
                    Dim linkedTask = currentProject.Tasks.FirstOrDefault(Function(t) t.Id = id)
                    Return linkedTask IsNot Nothing AndAlso linkedTask.Status = TaskStatus.Done
                End Function).Count()
        End Function
    End Class
End Namespace
