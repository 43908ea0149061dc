Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.ViewModels

Namespace Views.Dialogs
    ''' <summary>
    ''' Code-behind for the New Project Wizard dialog.
    ''' Creates its own ViewModel instance and handles RequestClose.
    ''' </summary>
    Partial Public Class NewProjectWizardDialog
        Inherits Window

        Public Sub New()
            InitializeComponent()

            ' The dialog creates its own view model, so a caller can reach it only through
            ' DataContext.
            Dim vm As New NewProjectWizardViewModel()
            DataContext = vm
            ' This only closes the window. DialogResult is not set here.
            AddHandler vm.RequestClose, Sub(s, e)
                                            ' Simply close the dialog here.
                                            Close()
                                        End Sub
        End Sub

        Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
            DragMove()
        End Sub
    End Class
End Namespace
