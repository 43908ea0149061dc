Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels

Namespace Views.Dialogs

''' <summary>
''' Code-behind for ExpenseEditorDialog.xaml
''' Wires up the title-bar drag, Close button, and the CloseAction set by the ViewModel.
''' </summary>
Public Class ExpenseEditorDialog

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Allows dragging the window via the custom title bar.</summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount = 2 Then
            ' Double-click: ignore
            Exit Sub
        End If
        DragMove()
    End Sub

    ''' <summary>Close button — acts as cancel.</summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
        Close()
    End Sub

    ''' <summary>
    ''' Called after constructing the ViewModel.
    ''' Sets up the DataContext and wires the CloseAction so the ViewModel
    ''' can close this dialog when Save or Cancel is executed.
    ''' </summary>
    Public Sub SetViewModel(vm As ExpenseEditorViewModel)
        ' Call this before ShowDialog; until then CloseAction is not wired, and Save or Cancel
        ' cannot close the window.
        DataContext = vm
        vm.CloseAction = Sub()
                             ' vm.DialogResult is read when the action runs, so the ViewModel must
                             ' set it before invoking CloseAction.
                             DialogResult = vm.DialogResult
                             Close()
                         End Sub
    End Sub

End Class
End Namespace
