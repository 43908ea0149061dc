' Keeps executed commands on an undo stack and undone ones on a redo stack, and mirrors their
' state in bindable properties after every change. Recording a new command empties the redo stack,
' and the undo history is trimmed to the newest fifty.
Imports System.Windows.Input
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Services.Interfaces

Namespace Services
Public Class UndoRedoService
    Inherits ObservableObject

    Private Const MaxStackSize As Integer = 50

    Private ReadOnly _undoStack As New Stack(Of IUndoableCommand)()
    Private ReadOnly _redoStack As New Stack(Of IUndoableCommand)()

    Private _canUndo As Boolean

    Public Property CanUndo As Boolean
        Get
            Return _canUndo
        End Get
        Private Set(value As Boolean)
            SetProperty(_canUndo, value)
        End Set
    End Property

    Private _canRedo As Boolean
    Public Property CanRedo As Boolean
        Get
            Return _canRedo
        End Get
        Private Set(value As Boolean)
            SetProperty(_canRedo, value)
        End Set
    End Property

    Private _lastActionDescription As String = String.Empty
    Public Property LastActionDescription As String
        Get
            Return _lastActionDescription
        End Get
        Private Set(value As String)
            SetProperty(_lastActionDescription, value)
        End Set
    End Property

    Public Sub ExecuteCommand(cmd As IUndoableCommand)
        cmd.Execute()
        RecordExecutedCommand(cmd)
    End Sub

    ''' <summary>
    ''' Used for commands whose action has already happened. Pushing a new command discards the redo
    ''' history, because that history no longer follows from the current state.
    ''' </summary>
    Public Sub RecordExecutedCommand(cmd As IUndoableCommand)
        _undoStack.Push(cmd)
        _redoStack.Clear()

        If _undoStack.Count > MaxStackSize Then
            ' Enumerating a stack yields the newest entry first, so Take keeps the newest fifty
            ' and Reverse re-pushes them oldest first. With 51 entries, only the oldest is lost.
            Dim newest As IUndoableCommand() =
                _undoStack.Take(MaxStackSize).Reverse().ToArray()

            _undoStack.Clear()

            For Each kept In newest
                _undoStack.Push(kept)
            Next
        End If

        UpdateState()
    End Sub

    Public Sub Undo()
        If _undoStack.Count = 0 Then Return

        ' Peek comes before Pop, so if cmd.Undo throws, the command stays on the undo stack and
        ' the redo stack is unchanged.
        Dim cmd As IUndoableCommand = _undoStack.Peek()
        cmd.Undo()
        _undoStack.Pop()
        _redoStack.Push(cmd)
        UpdateState()
    End Sub

    Public Sub Redo()
        If _redoStack.Count = 0 Then Return

        ' Uses the same order as Undo, so a failed Execute leaves the command on the redo stack.
        Dim cmd As IUndoableCommand = _redoStack.Peek()
        cmd.Execute()
        _redoStack.Pop()
        _undoStack.Push(cmd)
        UpdateState()
    End Sub

    Public Sub Clear()
        _undoStack.Clear()
        _redoStack.Clear()
        UpdateState()
    End Sub

    Private Sub UpdateState()
        CanUndo = _undoStack.Count > 0
        CanRedo = _redoStack.Count > 0
        LastActionDescription = If(_undoStack.Count > 0, _undoStack.Peek().Description, String.Empty)
        ' Asks WPF to re-query CanExecute on bound commands, so undo and redo controls refresh
        ' their enabled state.
        CommandManager.InvalidateRequerySuggested()
    End Sub
End Class
End Namespace
