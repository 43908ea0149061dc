' Code-behind for a row control whose layout lives entirely in XAML.
Imports System.Windows.Controls

Namespace Controls
Public Class GanttRow
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
