Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.Models

Namespace Views.Dialogs

''' <summary>
''' Dialog for editing an existing BudgetCategory.
''' The caller passes an existing BudgetCategory and the dialog binds to it
''' directly.  The original values are kept so that Cancel can restore them.
''' </summary>
Public Class BudgetCategoryEditorDialog

    Private ReadOnly _category As BudgetCategory

    ' Snapshot of original values so Cancel can restore them
    Private ReadOnly _originalName    As String
    Private ReadOnly _originalPlanned As Decimal
    Private ReadOnly _originalColor   As String

    Public Sub New(category As BudgetCategory)
        InitializeComponent()
        ' Edits land on the caller's object itself, so this snapshot is the only record of the
        ' values Cancel restores.
        _category = category
        _originalName    = category.Name
        _originalPlanned = category.PlannedAmount
        _originalColor   = category.Color
        Me.DataContext = category
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' A blank name is reverted and the dialog stays open, because no DialogResult is set.
        If String.IsNullOrWhiteSpace(_category.Name) Then
            ' Restore name if blank
            _category.Name = _originalName
            Return
        End If
        DialogResult = True
    End Sub

    ''' <summary>
    ''' Every snapshotted field is written back before closing, so the caller's object leaves Cancel
    ''' unchanged.
    ''' </summary>
    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' Restore original values
        _category.Name          = _originalName
        _category.PlannedAmount = _originalPlanned
        _category.Color         = _originalColor
        DialogResult = False
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        DragMove()
    End Sub

End Class
End Namespace
