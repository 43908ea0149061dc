' Code-behind for a card control defined wholly in its XAML.
Imports System.Windows.Controls

Namespace Controls
Public Class KanbanCard
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
