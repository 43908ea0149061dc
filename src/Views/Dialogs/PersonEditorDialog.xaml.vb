' Hosts a person editor whose PersonDetailViewModel must be supplied through SetViewModel after
' construction. The view model closes the window by calling its CloseAction, which copies its
' DialogResult onto the window, while the close button returns False directly.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels

Namespace Views.Dialogs
    Partial Public Class PersonEditorDialog
        Inherits Window

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' A double-click on the title bar skips DragMove.
            If e.ClickCount <> 2 Then
                DragMove()
            End If
        End Sub

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
            Close()
        End Sub

        ''' <summary>
        ''' Sets the view model and assigns its close action.
        ''' </summary>
        Public Sub SetViewModel(vm As PersonDetailViewModel)
            DataContext = vm
            vm.CloseAction = Sub()
                                 DialogResult = vm.DialogResult
                                 Close()
                             End Sub
        End Sub

    End Class
End Namespace
