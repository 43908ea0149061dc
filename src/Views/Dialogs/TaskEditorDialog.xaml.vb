' Hosts a task editor whose TaskDetailViewModel is attached through SetViewModel rather than the
' constructor. When the view model raises RequestClose, the window sets DialogResult from WasSaved
' and closes, so callers of ShowDialog learn whether the task was saved. The close button always
' returns False.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels

Namespace Views.Dialogs
    Partial Public Class TaskEditorDialog
        Inherits Window

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            If e.ClickCount <> 2 Then
                DragMove()
            End If
        End Sub

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
            Close()
        End Sub

        ''' <summary>
        ''' Sets the view model and subscribes to its RequestClose event.
        ''' </summary>
        Public Sub SetViewModel(vm As TaskDetailViewModel)
            DataContext = vm
            AddHandler vm.RequestClose, Sub(s, ev)
                                            DialogResult = vm.WasSaved
                                            Close()
                                        End Sub
        End Sub
    End Class
End Namespace
