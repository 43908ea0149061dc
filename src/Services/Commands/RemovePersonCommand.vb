' Removing one person from a shared observable collection becomes undoable, and the original
' position is preserved. Description names the person by first and last name.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RemovePersonCommand
        Implements IUndoableCommand

        Private ReadOnly _people As ObservableCollection(Of Person)
        Private ReadOnly _person As Person
        Private _index As Integer

        Public Sub New(people As ObservableCollection(Of Person), person As Person)
            _people = people
            _person = person
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Remove person ""{_person.FirstName} {_person.LastName}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Captures where the person was so Undo can put them back in the same place. If the
            ' person is absent, this is -1 and Remove is a no-op.
            _index = _people.IndexOf(_person)
            _people.Remove(_person)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Insert at the saved index succeeds only while 0 ≤ index ≤ Count. Anything else, such
            ' as a list shrunk by other edits, appends the person.
            If _index >= 0 AndAlso _index <= _people.Count Then
                _people.Insert(_index, _person)
            Else
                _people.Add(_person)
            End If
        End Sub

    End Class

End Namespace
