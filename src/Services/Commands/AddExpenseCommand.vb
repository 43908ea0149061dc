' Adding one expense to a shared observable collection becomes undoable. Execute appends the
' expense and Undo removes it, and Description labels the step with the expense's own Description
' text.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class AddExpenseCommand
        Implements IUndoableCommand

        Private ReadOnly _expenses As ObservableCollection(Of Expense)
        Private ReadOnly _expense As Expense

        Public Sub New(expenses As ObservableCollection(Of Expense), expense As Expense)
            _expenses = expenses
            _expense = expense
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Add expense ""{_expense.Description}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Skips the add when the expense is already in the list, so a second Execute leaves
            ' one copy rather than two.
            If Not _expenses.Contains(_expense) Then
                _expenses.Add(_expense)
            End If
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Removing an expense that isn't present simply does nothing, so Undo never throws for
            ' a missing item.
            _expenses.Remove(_expense)
        End Sub

    End Class

End Namespace
