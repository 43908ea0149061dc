' Search input control exposing its text as SearchText, with a configurable placeholder and a
' clear button. SearchText binds two-way by default, so a XAML binding needs no Mode setting for
' the value to flow back to its source.
Imports System
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
Public Class SearchBox
    Inherits UserControl

    Public Shared ReadOnly SearchTextProperty As DependencyProperty =
        DependencyProperty.Register("SearchText", GetType(String), GetType(SearchBox),
            New FrameworkPropertyMetadata(String.Empty,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Shared ReadOnly PlaceholderProperty As DependencyProperty =
        DependencyProperty.Register("Placeholder", GetType(String), GetType(SearchBox),
            New PropertyMetadata("Search..."))

    Public Property SearchText As String
        Get
            Return CStr(GetValue(SearchTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SearchTextProperty, value)
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return CStr(GetValue(PlaceholderProperty))
        End Get
        Set(ByVal value As String)
            SetValue(PlaceholderProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Clearing goes through the dependency property, so a two-way bound source is emptied as well
    ''' as the control.
    ''' </summary>
    Private Sub ClearButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SearchText = String.Empty
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
