' Removes one expense from a shared observable collection while remembering its index. Undo
' restores the expense to its former slot, so sorted or grouped lists keep their order.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RemoveExpenseCommand
        Implements IUndoableCommand

        Private ReadOnly _expenses As ObservableCollection(Of Expense)
        Private ReadOnly _expense As Expense
        Private _index As Integer

        Public Sub New(expenses As ObservableCollection(Of Expense), expense As Expense)
            _expenses = expenses
            _expense = expense
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Remove expense ""{_expense.Description}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' The position is recorded on every Execute, so a redo after undo captures the current
            ' index again.
            _index = _expenses.IndexOf(_expense)
            _expenses.Remove(_expense)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Index equal to Count is allowed, since Insert at Count is the same as appending. Any
            ' other out-of-range value, including -1, goes to Add instead.
            If _index >= 0 AndAlso _index <= _expenses.Count Then
                _expenses.Insert(_index, _expense)
            Else
                _expenses.Add(_expense)
            End If
        End Sub

    End Class

End Namespace
