Namespace Services.Interfaces
''' <summary>
''' Represents a single recently opened project entry.
''' </summary>
Public Class RecentProjectEntry
    ''' <summary>Full path to the .ppp project file.</summary>
    Public Property FilePath As String
    ''' <summary>Project name for display.</summary>
    Public Property ProjectName As String
    ''' <summary>When the project was last opened.</summary>
    Public Property LastOpened As DateTime
End Class
End Namespace
