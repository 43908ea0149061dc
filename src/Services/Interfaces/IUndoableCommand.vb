Namespace Services.Interfaces
''' <summary>
''' Undo must restore the state that existed before Execute ran.
''' Redo calls Execute again after Undo, so both steps must be repeatable.
''' </summary>
Public Interface IUndoableCommand
    ''' <summary>Human-readable description of what was done (e.g., "Delete Task 'Build prototype'").</summary>
    ReadOnly Property Description As String
    ''' <summary>Performs the action.</summary>
    Sub Execute()
    ''' <summary>Reverses the action.</summary>
    Sub Undo()
End Interface
End Namespace
