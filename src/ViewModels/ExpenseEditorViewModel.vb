' Lets the user edit an expense's fields in a dialog, and writes them back to the original Expense
' object only when the user saves. The constructor copies each field into backing fields and fills
' the people list from the current project, so bound properties change only those copies. Save
' copies the values back, sets DialogResult to True and calls CloseAction. Cancel leaves the
' expense untouched and also calls CloseAction.
Imports System.Collections.ObjectModel
Imports Microsoft.Win32
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
''' <summary>
''' ViewModel for adding or editing an expense.
''' </summary>
Public Class ExpenseEditorViewModel
    Inherits ViewModelBase

    Private ReadOnly _expense As Expense
    Private ReadOnly _projectService As IProjectService
    ''' <summary>
    ''' Stays False unless OnSave runs, so any close that does not go through Save reports a cancel.
    ''' </summary>
    Private _dialogResult As Boolean = False

    Public Sub New(expense As Expense, projectService As IProjectService)
        _expense = expense
        _projectService = projectService

        ' Writes the backing fields directly, so SetProperty is not called while the editor is
        ' being built.
        _description = expense.Description
        _amount = expense.Amount
        _expenseDate = expense.Date
        _vendor = expense.Vendor
        _receiptPath = expense.ReceiptPath
        _personId = expense.PersonId
        _notes = expense.Notes

        ' The people list is built only once, here, and is not refreshed afterwards.
        BuildAvailablePeople()
    End Sub

    ''' <summary>
    ''' True if user clicked Save; False if Cancel/closed.
    ''' </summary>
    Public ReadOnly Property DialogResult As Boolean
        Get
            Return _dialogResult
        End Get
    End Property

    #Region "Form Fields"

    Private _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            SetProperty(_description, value, "Description")
        End Set
    End Property

    Private _amount As Decimal
    Public Property Amount As Decimal
        Get
            Return _amount
        End Get
        Set(value As Decimal)
            SetProperty(_amount, value, "Amount")
        End Set
    End Property

    Private _expenseDate As Date
    Public Property ExpenseDate As Date
        Get
            Return _expenseDate
        End Get
        Set(value As Date)
            SetProperty(_expenseDate, value, "ExpenseDate")
        End Set
    End Property

    Private _vendor As String
    Public Property Vendor As String
        Get
            Return _vendor
        End Get
        Set(value As String)
            SetProperty(_vendor, value, "Vendor")
        End Set
    End Property

    Private _receiptPath As String
    Public Property ReceiptPath As String
        Get
            Return _receiptPath
        End Get
        Set(value As String)
            SetProperty(_receiptPath, value, "ReceiptPath")
        End Set
    End Property

    ''' <summary>
    ''' Nullable so an expense can have no person assigned.
    ''' </summary>
    Private _personId As Guid?
    Public Property PersonId As Guid?
        Get
            Return _personId
        End Get
        Set(value As Guid?)
            SetProperty(_personId, value, "PersonId")
        End Set
    End Property

    Private _notes As String
    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            SetProperty(_notes, value, "Notes")
        End Set
    End Property

    Private _availablePeople As ObservableCollection(Of Person)
    Public Property AvailablePeople As ObservableCollection(Of Person)
        Get
            Return _availablePeople
        End Get
        Set(value As ObservableCollection(Of Person))
            SetProperty(_availablePeople, value, "AvailablePeople")
        End Set
    End Property

    #End Region

    #Region "Commands"

    ''' <summary>
    ''' Each command is created on first read and then reused, so every binding gets the same
    ''' instance.
    ''' </summary>
    Private _saveCommand As RelayCommand
    Public ReadOnly Property SaveCommand As RelayCommand
        Get
            If _saveCommand Is Nothing Then
                _saveCommand = New RelayCommand(
                    Sub(param)
                        OnSave()
                    End Sub,
                    Function(param)
                        ' Save is enabled only for a positive amount; for example, 0 or -5.00
                        ' disables it, matching the rule in ValidateProperty.
                        Return Amount > 0
                    End Function)
            End If
            Return _saveCommand
        End Get
    End Property

    Private _cancelCommand As RelayCommand
    Public ReadOnly Property CancelCommand As RelayCommand
        Get
            If _cancelCommand Is Nothing Then
                _cancelCommand = New RelayCommand(
                    Sub(param)
                        OnCancel()
                    End Sub, Nothing)
            End If
            Return _cancelCommand
        End Get
    End Property

    Private _browseReceiptCommand As RelayCommand
    Public ReadOnly Property BrowseReceiptCommand As RelayCommand
        Get
            If _browseReceiptCommand Is Nothing Then
                _browseReceiptCommand = New RelayCommand(
                    Sub(param)
                        OnBrowseReceipt()
                    End Sub, Nothing)
            End If
            Return _browseReceiptCommand
        End Get
    End Property

    #End Region

    #Region "Close Action"

    ''' <summary>
    ''' Both Save and Cancel invoke this. The null-conditional call means that if it is unset, Save
    ''' still writes back and sets DialogResult, but nothing closes.
    ''' </summary>
    Public Property CloseAction As Action

    #End Region

    #Region "Methods"

    ''' <summary>
    ''' Changes only the in-memory expense object passed to the constructor; nothing is stored by
    ''' this method.
    ''' </summary>
    Private Sub OnSave()
        _expense.Description = Description
        _expense.Amount = Amount
        _expense.Date = ExpenseDate
        _expense.Vendor = Vendor
        _expense.ReceiptPath = ReceiptPath
        _expense.PersonId = PersonId
        _expense.Notes = Notes

        ' Set before CloseAction runs, so code reacting to the close already sees True.
        _dialogResult = True
        CloseAction?.Invoke()
    End Sub

    Private Sub OnCancel()
        _dialogResult = False
        CloseAction?.Invoke()
    End Sub

    Private Sub OnBrowseReceipt()
        Dim dialog As New OpenFileDialog() With {
        .Filter = "All Files (*.*)|*.*|Images (*.png;*.jpg;*.jpeg)|*.png;*.jpg;*.jpeg|PDF (*.pdf)|*.pdf",
        .Title = "Select Receipt"
    }

        ' ShowDialog returns a nullable Boolean; Nothing and False both count as no selection and
        ' leave ReceiptPath unchanged.
        If dialog.ShowDialog() Then
            ' Assigns through the property so the change goes through SetProperty.
            ReceiptPath = dialog.FileName
        End If
    End Sub

    Private Sub BuildAvailablePeople()
        _availablePeople = New ObservableCollection(Of Person)()

        ' With no project loaded, the list stays empty rather than Nothing, so bindings still get
        ' a collection.
        If _projectService.IsProjectLoaded Then
            ' Copies the project's Person references into a new collection; changing this
            ' collection does not change the project's list.
            For Each personItem In _projectService.CurrentProject.People
                _availablePeople.Add(personItem)
            Next
        End If
    End Sub

    #End Region

    #Region "Validation"

    ''' <summary>
    ''' Only Amount is checked, and returning Nothing means no error. For example, an Amount of 0
    ''' returns the message, while 12.50 returns Nothing.
    ''' </summary>
    Protected Overrides Function ValidateProperty(propertyName As String) As String
        Select Case propertyName
            Case NameOf(Amount)
                If Amount <= 0 Then
                    Return "Amount must be greater than zero."
                End If
        End Select

        Return Nothing
    End Function

    #End Region

End Class
End Namespace
