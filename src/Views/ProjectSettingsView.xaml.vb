' Code-behind that only runs InitializeComponent to load its XAML content.
Imports System.Windows.Controls

Namespace Views
Public Class ProjectSettingsView
    Inherits UserControl

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
