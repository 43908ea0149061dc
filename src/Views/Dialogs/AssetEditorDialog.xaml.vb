' Code-behind for the asset editor window. The title bar drags the window, the close button
' cancels it, and SetViewModel binds an AssetDetailViewModel and hands it a callback that copies
' its DialogResult onto the window and closes it.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels

Namespace Views.Dialogs

    Partial Public Class AssetEditorDialog
        Inherits Window

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            ' A double click does not start a drag.
            If e.ClickCount <> 2 Then DragMove()
        End Sub

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
            Close()
        End Sub

        Public Sub SetViewModel(vm As AssetDetailViewModel)
            DataContext = vm
            ' Assigning DialogResult throws unless the window was opened with ShowDialog.
            vm.CloseAction = Sub()
                                 DialogResult = vm.DialogResult
                                 Close()
                             End Sub
        End Sub

    End Class

End Namespace
