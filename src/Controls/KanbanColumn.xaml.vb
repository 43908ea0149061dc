' Code-behind only runs InitializeComponent; the column is pure XAML.
Imports System.Windows.Controls

Namespace Controls
Public Class KanbanColumn
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
