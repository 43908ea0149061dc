' Code-behind with no members beyond what the XAML generates.
Namespace Views

    Public Class AssetListView

    End Class

End Namespace
