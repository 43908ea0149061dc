' Plain data holders for drawing chart rows and listing milestones. Bar segments and milestone
' markers carry plot coordinates plus a color string, and markers can also report progress on
' their linked tasks. The display item wraps a Milestone model and falls back to defaults when
' none is set. Tick items pair a bottom-axis position with its label.
Imports Phantom_Planner.Models

Namespace ViewModels

    ''' <summary>Represents a colored bar segment within a phase/row.</summary>
    Public Class PhaseBarItem
        Public Property Name As String
        Public Property X As Double
        Public Property Y As Double
        Public Property Width As Double
        Public Property Color As String
    End Class

    ''' <summary>Represents a milestone marker sitting on a row.</summary>
    Public Class MilestoneMarkerItem
        Public Property Name As String
        Public Property X As Double
        Public Property MarkerY As Double
        Public Property IsCompleted As Boolean
        Public Property Color As String

        ' M4: task-driven milestone fields
        Public Property IsTaskMilestone As Boolean
        Public Property LinkedTaskCount As Integer
        Public Property CompletedLinkedTaskCount As Integer
        Public ReadOnly Property LinkedProgressText As String
            Get
                ' With no linked tasks the text is empty, so such a marker shows no progress;
                ' otherwise 3 completed of 5 linked gives "3/5 tasks".
                If LinkedTaskCount = 0 Then Return String.Empty
                Return $"{CompletedLinkedTaskCount}/{LinkedTaskCount} tasks"
            End Get
        End Property
    End Class

    ''' <summary>Represents a milestone entry displayed in the milestone list.</summary>
    Public Class MilestoneDisplayItem
        Public Property Milestone As Milestone
        ''' <summary>
        ''' With no Milestone set, Name and Description return Nothing, while TargetDate falls back
        ''' to today and IsCompleted to False.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return Milestone?.Name
            End Get
        End Property
        Public ReadOnly Property TargetDate As Date
            Get
                Return If(Milestone?.TargetDate, Date.Today)
            End Get
        End Property
        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return If(Milestone?.IsCompleted, False)
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return Milestone?.Description
            End Get
        End Property

        ' M4: task-driven milestone fields
        Public Property HasLinkedTasks As Boolean
        Public Property LinkedTasksProgress As String
    End Class

    ''' <summary>Tick label data for the bottom axis.</summary>
    Public Class DateTickItem
        Public Property X As Double
        ''' <summary>
        ''' Defaults to empty so a tick never carries a null label.
        ''' </summary>
        Public Property Label As String = String.Empty
    End Class

End Namespace
