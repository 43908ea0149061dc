Imports System.Windows
Imports System.Windows.Controls
Imports Phantom_Planner.Models.Enums

Namespace Controls
''' <summary>
''' Pill-shaped badge displaying task status with color-coded background.
''' </summary>
Public Class TaskStatusBadge
    Inherits UserControl

    ''' <summary>Dependency property for task status.</summary>
    Public Shared ReadOnly StatusProperty As DependencyProperty =
        DependencyProperty.Register("Status", GetType(Models.Enums.TaskStatus), GetType(TaskStatusBadge),
            New PropertyMetadata(Models.Enums.TaskStatus.Backlog))

    ''' <summary>
    ''' Calls InitializeComponent, so the XAML must load before Status is used.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Gets or sets the displayed task status.</summary>
    Public Property Status As Models.Enums.TaskStatus
        Get
            ' Until Status is set, this returns Backlog, the default registered in the property
            ' metadata.
            Return CType(GetValue(StatusProperty), Models.Enums.TaskStatus)
        End Get
        Set(value As Models.Enums.TaskStatus)
            ' Bindings and styles set the dependency property directly and skip this setter, so
            ' extra logic here would not run for them.
            SetValue(StatusProperty, value)
        End Set
    End Property

End Class
End Namespace
