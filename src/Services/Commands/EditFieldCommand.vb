' A generic undoable edit of a single value through a caller-supplied setter. The caller passes
' both old and new values, and Undo can only restore exactly what it was given.
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class EditFieldCommand(Of T)
        Implements IUndoableCommand

        Private ReadOnly _setter As Action(Of T)
        Private ReadOnly _oldValue As T
        Private ReadOnly _newValue As T
        Private ReadOnly _description As String

        Public Sub New(description As String, setter As Action(Of T), oldValue As T, newValue As T)
            _description = description
            _setter = setter
            _oldValue = oldValue
            _newValue = newValue
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return _description
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Execute and Undo call the same setter and differ only in the value passed. Renaming
            ' "A" to "B" calls setter("B"), then setter("A") on undo.
            _setter(_newValue)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _setter(_oldValue)
        End Sub

    End Class

End Namespace
