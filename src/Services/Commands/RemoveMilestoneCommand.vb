' An undoable removal of one milestone that records where it sat. Execute stores the milestone's
' index and removes it, and Undo reinserts it at that index, or at the end if the index no longer
' fits.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RemoveMilestoneCommand
        Implements IUndoableCommand

        Private ReadOnly _milestones As ObservableCollection(Of Milestone)
        Private ReadOnly _milestone As Milestone
        Private _index As Integer

        Public Sub New(milestones As ObservableCollection(Of Milestone), milestone As Milestone)
            _milestones = milestones
            _milestone = milestone
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Remove milestone ""{_milestone.Name}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' IndexOf runs before Remove because afterward the milestone would no longer be found
            ' and the index would be -1.
            _index = _milestones.IndexOf(_milestone)
            _milestones.Remove(_milestone)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' For example, with milestones [A,B,C], removing B saves 1, so Undo inserts B back
            ' between A and C. If other removals left fewer than one item, it is appended.
            If _index >= 0 AndAlso _index <= _milestones.Count Then
                _milestones.Insert(_index, _milestone)
            Else
                _milestones.Add(_milestone)
            End If
        End Sub

    End Class

End Namespace
