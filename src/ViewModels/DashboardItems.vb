Namespace ViewModels

''' <summary>
''' Percent is stored as given, and nothing here derives it from DoneTasks and TotalTasks, so
''' whoever fills the item sets each value separately.
''' </summary>
Public Class PhaseProgressItem
    Public Property Name As String
    Public Property Percent As Double
    Public Property Color As String
    Public Property TotalTasks As Integer
    Public Property DoneTasks As Integer
End Class

''' <summary>
''' Count and Percent are independent settable values, and neither is computed from the other here.
''' </summary>
Public Class StatusCountItem
    Public Property Status As Phantom_Planner.Models.Enums.TaskStatus
    Public Property Count As Integer
    Public Property Percent As Double
End Class

Public Class WorkloadItem
    Public Property Name As String
    Public Property PendingHours As Double
    Public Property Percent As Double

    ''' <summary>
    ''' Level is recomputed from PendingHours on every read and ignores Percent; for example, 25
    ''' pending hours yields Medium.
    ''' </summary>
    Public ReadOnly Property Level As String
        Get
            ' Boundaries are inclusive: 40 is High, 20 to just under 40 is Medium, and anything
            ' lower, including zero or negative hours, is Low.
            If PendingHours >= 40 Then
                Return "High"
            ElseIf PendingHours >= 20 Then
                Return "Medium"
            Else
                Return "Low"
            End If
        End Get
    End Property
End Class

Public Class RecentItem
    Public Property Name As String
    Public Property ItemType As String
    Public Property ModifiedDate As Date
End Class

End Namespace
