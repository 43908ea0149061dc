Namespace ViewModels

    ''' <summary>Represents a single row in the Gantt chart with pre-computed pixel positions.</summary>
    Public Class GanttRowItem
        ''' <summary>
        ''' Text properties default to String.Empty, so a row built without a label, assignee or
        ''' status never holds Nothing.
        ''' </summary>
        Public Property Label As String = String.Empty
        Public Property BarX As Double             ' Left position in pixels
        Public Property BarWidth As Double         ' Width in pixels
        ''' <summary>
        ''' Colors are kept as hex strings rather than brushes, so these records hold no WPF types.
        ''' A bar whose color is never set uses this default.
        ''' </summary>
        Public Property BarColor As String = "#CBA6F7" ' Hex color for the bar
        Public Property IsPhaseRow As Boolean      ' True for phase header rows
        Public Property IsTaskMilestone As Boolean ' True when the underlying task is a milestone
        Public Property ProgressPercent As Double  ' 0-100 for progress fill
        Public Property AssigneeName As String = String.Empty
        Public Property StatusText As String = String.Empty
        Public Property TaskId As Guid
        Public Property Task As Models.TaskItem    ' The task drawn by this row; Nothing for phase rows
        Public Property IsCriticalPath As Boolean  ' True if this task is on the critical path
        Public Property RowIndex As Integer        ' Zero-based vertical row index within stacked layout
    End Class

    ''' <summary>Represents a dependency arrow path between two Gantt bars.</summary>
    Public Class GanttDependencyArrow
        Public Property Data As String = String.Empty  ' Path data
    End Class

    ''' <summary>Represents a milestone marker on the Gantt chart.</summary>
    Public Class GanttMilestoneItem
        Public Property Name As String = String.Empty
        Public Property X As Double                ' Position in pixels
        Public Property Y As Double                ' Vertical center in pixels
        Public Property IsCompleted As Boolean
        Public Property Color As String = "#94E2D5"
    End Class

    ''' <summary>Represents a time tick mark on the time axis.</summary>
    Public Class GanttTickMark
        Public Property X As Double                ' Position in pixels
        Public Property Label As String = String.Empty
        ''' <summary>
        ''' A tick built without an explicit Width gets a 100-pixel column.
        ''' </summary>
        Public Property Width As Double = 100       ' Width of this time column
    End Class

    ''' <summary>Event arguments for task reschedule via drag.</summary>
    Public Class RescheduleArgs
        Public Property TaskId As Guid
        ''' <summary>
        ''' Start and end arrive together, so a handler receives the whole new span in one call.
        ''' </summary>
        Public Property NewStartDate As Date
        Public Property NewEndDate As Date
    End Class

End Namespace
