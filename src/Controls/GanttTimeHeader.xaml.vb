' Code-behind only loads the XAML; the header has no logic here.
Imports System.Windows.Controls

Namespace Controls
Public Class GanttTimeHeader
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
