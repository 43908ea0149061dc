' Implements the application's dialog operations on WPF: file pickers, yes/no confirmation,
' messages, an unsaved-changes prompt, modal editors for tasks, people, assets, expenses, budget
' categories and milestones, and a new-project wizard. The custom windows are parented to the main
' window when one exists and shown modally. A nullable dialog result is reduced to True only when
' it is explicitly true. Editors that need project data get the project service through their view
' models.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.Views.Dialogs
Imports Microsoft.Win32
Imports System.Windows

Namespace Services

    Public Class DialogService
        Implements IDialogService

        ''' <summary>
        ''' Used only to hand to the task, person, asset and expense editor view models.
        ''' </summary>
        Private ReadOnly _projectService As IProjectService

        Public Sub New(projectService As IProjectService)
            _projectService = projectService
        End Sub

        ''' <summary>
        ''' Shows an Open File dialog for opening projects.
        ''' </summary>
        Public Function ShowOpenFileDialog(filter As String) As String Implements IDialogService.ShowOpenFileDialog
            ' The filter uses the standard "description|pattern" form of the file dialogs. The
            ' title is fixed, so every call is labelled as opening a project.
            Dim dialog As New OpenFileDialog With {
                .Filter = filter,
                .Title = "Open Project"
            }

            ' ShowDialog returns a nullable Boolean. Comparing to True treats cancel and Nothing
            ' alike and returns Nothing to the caller.
            If dialog.ShowDialog() = True Then
                Return dialog.FileName
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Shows a Save File dialog for exporting/saving projects.
        ''' </summary>
        Public Function ShowSaveFileDialog(filter As String, defaultName As String) As String Implements IDialogService.ShowSaveFileDialog
            ' The default name pre-fills the file-name box. The title stays "Save Project" for
            ' every caller.
            Dim dialog As New SaveFileDialog With {
                .Filter = filter,
                .FileName = defaultName,
                .Title = "Save Project"
            }

            If dialog.ShowDialog() = True Then
                Return dialog.FileName
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Shows a yes/no confirmation dialog.
        ''' </summary>
        Public Function ShowConfirmation(title As String, message As String) As Boolean Implements IDialogService.ShowConfirmation
            ' Reuses the delete-confirmation window, differing from ShowMessage only in the button
            ' text and the final flag.
            Dim dialog As New ConfirmDeleteDialog(title, message, "Yes", True)
            ' MainWindow can be Nothing, for instance before the first window exists. Owner is
            ' then left unset and the dialog opens unowned.
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If

            Dim result = dialog.ShowDialog()
            ' Closing without choosing yields False or Nothing, both mapped to False, so only an
            ' explicit Yes returns True.
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ConfirmSaveChanges() As MessageBoxResult Implements IDialogService.ConfirmSaveChanges
            ' The stock message box is used because three answers are needed. The caller receives
            ' Yes, No or Cancel unchanged and decides what each means.
            Return MessageBox.Show(
                "Save changes to the current project before continuing?",
                "Unsaved Changes",
                MessageBoxButton.YesNoCancel,
                MessageBoxImage.Warning)
        End Function

        Public Sub ShowMessage(title As String, message As String) Implements IDialogService.ShowMessage
            Dim dialog As New ConfirmDeleteDialog(title, message, "OK", False)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            ' The result is ignored because this dialog only informs.
            dialog.ShowDialog()
        End Sub

        Public Function ShowTaskEditor(task As TaskItem) As Boolean Implements IDialogService.ShowTaskEditor
            ' The view model wraps the task being edited and is attached before the window is
            ' shown.
            Dim viewModel As New ViewModels.TaskDetailViewModel(task, _projectService)
            Dim dialog As New TaskEditorDialog()
            dialog.SetViewModel(viewModel)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ShowPersonEditor(person As Person) As Boolean Implements IDialogService.ShowPersonEditor
            Dim viewModel As New ViewModels.PersonDetailViewModel(person, _projectService)
            Dim dialog As New PersonEditorDialog()
            dialog.SetViewModel(viewModel)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ShowAssetEditor(asset As Asset) As Boolean Implements IDialogService.ShowAssetEditor
            Dim viewModel As New ViewModels.AssetDetailViewModel(asset, _projectService)
            ' The asset preview is loaded before the window is created, so that work happens
            ' before the editor opens.
            viewModel.LoadPreview()
            Dim dialog As New AssetEditorDialog()
            dialog.SetViewModel(viewModel)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ShowExpenseEditor(expense As Expense) As Boolean Implements IDialogService.ShowExpenseEditor
            Dim viewModel As New ViewModels.ExpenseEditorViewModel(expense, _projectService)
            Dim dialog As New ExpenseEditorDialog()
            dialog.SetViewModel(viewModel)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ShowNewProjectWizard() As Project Implements IDialogService.ShowNewProjectWizard
            Dim dialog As New NewProjectWizardDialog()
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            ' The returned value is not used. The wizard's outcome is read from its view model
            ' instead.
            dialog.ShowDialog()

            ' If the DataContext is not the wizard view model, or the wizard was not accepted, no
            ' project is built and Nothing is returned.
            Dim wizardVM = TryCast(dialog.DataContext, ViewModels.NewProjectWizardViewModel)
            If wizardVM IsNot Nothing AndAlso wizardVM.DialogResult Then
                Return wizardVM.BuildProject()
            End If
            Return Nothing
        End Function

        Public Function ShowBudgetCategoryEditor(category As BudgetCategory) As Boolean Implements IDialogService.ShowBudgetCategoryEditor
            ' Budget category and milestone dialogs receive the model directly in their
            ' constructors, with no view model or project service from here.
            Dim dialog As New BudgetCategoryEditorDialog(category)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

        Public Function ShowMilestoneEditor(milestone As Milestone, allTasks As IEnumerable(Of TaskItem)) As Boolean Implements IDialogService.ShowMilestoneEditor
            ' Unlike the other editors, the milestone dialog also gets the caller's full task
            ' sequence alongside the milestone.
            Dim dialog As New MilestoneEditorDialog(milestone, allTasks)
            Dim mainWindow = Application.Current.MainWindow
            If mainWindow IsNot Nothing Then
                dialog.Owner = mainWindow
            End If
            Dim result = dialog.ShowDialog()
            Return result.HasValue AndAlso result.Value
        End Function

    End Class

End Namespace
