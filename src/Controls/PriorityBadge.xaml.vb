Imports System.Windows
Imports System.Windows.Controls

Namespace Controls
''' <summary>
''' User control exposing Priority as a dependency property, so XAML can bind or style it.
''' </summary>
Public Class PriorityBadge
    Inherits UserControl

    ''' <summary>
    ''' Defaults to None, so an unbound badge still holds a valid enum value.
    ''' </summary>
    Public Shared ReadOnly PriorityProperty As DependencyProperty =
        DependencyProperty.Register("Priority", GetType(Models.Enums.TaskPriority), GetType(PriorityBadge),
            New PropertyMetadata(Models.Enums.TaskPriority.None))

    ''' <summary>
    ''' Bindings and XAML write the dependency property directly, bypassing this wrapper, so code
    ''' added here would not run for them.
    ''' </summary>
    Public Property Priority As Models.Enums.TaskPriority
        Get
            Return CType(GetValue(PriorityProperty), Models.Enums.TaskPriority)
        End Get
        Set(ByVal value As Models.Enums.TaskPriority)
            SetValue(PriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent loads the markup, so named elements exist only after it runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
