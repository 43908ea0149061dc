Namespace Services.Interfaces
''' <summary>
''' Redo calls Execute again after Undo, so both steps must be repeatable.
''' </summary>
Public Interface IUndoableCommand
    ReadOnly Property Description As String
    Sub Execute()
    Sub Undo()
End Interface
End Namespace
