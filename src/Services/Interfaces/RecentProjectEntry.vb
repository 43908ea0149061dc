Namespace Services.Interfaces

    ''' <summary>
    ''' A single entry in the recent-projects list.
    ''' </summary>
    Public Class RecentProjectEntry
        Public Property FilePath As String
        Public Property ProjectName As String
        ''' <summary>
        ''' The Kind of this Date is whatever the caller assigns.
        ''' </summary>
        Public Property LastOpened As Date
    End Class

End Namespace
