Namespace Services.Interfaces

    ''' <summary>
    ''' A single entry in the recent-projects list.
    ''' Represents a single recently opened project entry.
    ''' </summary>
    Public Class RecentProjectEntry
        ''' <summary>Full path to the .ppp project file.</summary>
        Public Property FilePath As String
        ''' <summary>Project name for display.</summary>
        Public Property ProjectName As String
        ''' <summary>
        ''' When the project was last opened.
        ''' The Kind of this Date is whatever the caller assigns.
        ''' </summary>
        Public Property LastOpened As Date
    End Class

End Namespace
