Imports System.Windows
Imports Phantom_Planner.Models

Namespace Services.Interfaces
''' <summary>
''' Keeps modal prompts behind an interface so view models can ask for paths, confirmations and
''' edits without creating windows. The path pickers return Nothing on cancel, so callers must check
''' before using the result. ConfirmSaveChanges returns a MessageBoxResult, which ties callers to
''' the WPF Yes, No and Cancel values.
''' </summary>
Public Interface IDialogService

    ''' <summary>Shows a file open dialog and returns the selected path, or Nothing.</summary>
    Function ShowOpenFileDialog(filter As String) As String

    ''' <summary>Shows a file save dialog and returns the selected path, or Nothing.</summary>
    Function ShowSaveFileDialog(filter As String, defaultName As String) As String

    ''' <summary>Shows an Ok/Cancel confirmation dialog.</summary>
    Function ShowConfirmation(title As String, message As String) As Boolean

    ''' <summary>Shows a Yes/No/Cancel dialog for save prompts. Returns Yes, No, or Cancel.</summary>
    Function ConfirmSaveChanges() As MessageBoxResult

    ''' <summary>Shows a generic message dialog.</summary>
    Sub ShowMessage(title As String, message As String)

    ''' <summary>Shows the Add/Edit Task dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowTaskEditor(task As TaskItem) As Boolean

    ''' <summary>Shows the Add/Edit Person dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowPersonEditor(person As Person) As Boolean

    ''' <summary>Shows the Add/Edit Asset dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowAssetEditor(asset As Asset) As Boolean

    ''' <summary>Shows the Add/Edit Expense dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowExpenseEditor(expense As Expense) As Boolean

    ''' <summary>Shows the Add/Edit Budget Category dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowBudgetCategoryEditor(category As BudgetCategory) As Boolean

    ''' <summary>Shows the Add/Edit Milestone dialog. Returns True if saved, False if cancelled.</summary>
    Function ShowMilestoneEditor(milestone As Milestone, allTasks As IEnumerable(Of TaskItem)) As Boolean

    ''' <summary>Shows the New Project wizard. Returns the created Project, or Nothing if cancelled.</summary>
    Function ShowNewProjectWizard() As Project

End Interface
End Namespace
