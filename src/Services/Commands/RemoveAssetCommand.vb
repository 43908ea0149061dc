' An undoable removal of one asset that remembers the asset's position. Undo puts it back where it
' was rather than at the end, keeping list order stable across undo and redo.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class RemoveAssetCommand
        Implements IUndoableCommand

        Private ReadOnly _assets As ObservableCollection(Of Asset)
        Private ReadOnly _asset As Asset
        Private _index As Integer

        Public Sub New(assets As ObservableCollection(Of Asset), asset As Asset)
            _assets = assets
            _asset = asset
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Remove asset ""{_asset.Name}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' The index must be read before Remove. A missing asset gives -1, and Remove then does
            ' nothing.
            _index = _assets.IndexOf(_asset)
            _assets.Remove(_asset)
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Reinserts at the saved index while it still fits. For example, index 2 is restored
            ' to 2, but an index of -1 or one past Count falls back to appending.
            If _index >= 0 AndAlso _index <= _assets.Count Then
                _assets.Insert(_index, _asset)
            Else
                _assets.Add(_asset)
            End If
        End Sub

    End Class

End Namespace
