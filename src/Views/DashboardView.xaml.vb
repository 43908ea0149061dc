Namespace Views

    ''' <summary>
    ''' Declares DashboardView with an empty body, so it adds no members or behavior here.
    ''' </summary>
    Public Class DashboardView

    End Class

End Namespace
