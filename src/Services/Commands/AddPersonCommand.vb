' Adding one person to a shared observable collection becomes undoable. Execute appends the
' person, Undo removes them, and Description shows first and last name separated by one space.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class AddPersonCommand
        Implements IUndoableCommand

        Private ReadOnly _people As ObservableCollection(Of Person)
        Private ReadOnly _person As Person

        Public Sub New(people As ObservableCollection(Of Person), person As Person)
            _people = people
            _person = person
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                ' If either name part is empty, the label keeps the separating space, e.g. "Add
                ' person "Ann "".
                Return $"Add person ""{_person.FirstName} {_person.LastName}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' Guarded so re-running Execute cannot put the same person in the list twice.
            If Not _people.Contains(_person) Then
                _people.Add(_person)
            End If
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            _people.Remove(_person)
        End Sub

    End Class

End Namespace
