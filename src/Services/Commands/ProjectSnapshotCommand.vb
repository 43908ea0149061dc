' Records an edit as two strings, the state before and the state after, and leaves applying them
' to a restore delegate supplied by the caller. Execute passes the after string and Undo passes
' the before string. The command itself never reads or parses either one.
Imports System.Text.Json
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class ProjectSnapshotCommand
        Implements IUndoableCommand

        Private ReadOnly _before As String
        Private ReadOnly _after As String
        ''' <summary>
        ''' The delegate is supplied by the caller, and it decides how a string is turned back into
        ''' project state.
        ''' </summary>
        Private ReadOnly _restore As Action(Of String)

        Public Sub New(ByVal before As String, ByVal after As String, ByVal restore As Action(Of String))
            _before = before
            _after = after
            _restore = restore
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                ' The text is fixed, whatever the edit was.
                Return "Edit project"
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            _restore(_after)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _restore(_before)
        End Sub

    End Class

End Namespace
