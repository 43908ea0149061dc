' An undoable add of one milestone to the shared observable milestone collection. Execute appends
' it at the end, and Undo removes that same milestone, so repeated undo and redo toggle its
' presence.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class AddMilestoneCommand
        Implements IUndoableCommand

        Private ReadOnly _milestones As ObservableCollection(Of Milestone)
        Private ReadOnly _milestone As Milestone

        Public Sub New(milestones As ObservableCollection(Of Milestone), milestone As Milestone)
            _milestones = milestones
            _milestone = milestone
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Add milestone ""{_milestone.Name}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' The Contains check stops a second Execute from adding a duplicate entry for the same
            ' milestone.
            If Not _milestones.Contains(_milestone) Then
                _milestones.Add(_milestone)
            End If
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Remove deletes only the first match and returns False if none is found.
            _milestones.Remove(_milestone)
        End Sub

    End Class

End Namespace
