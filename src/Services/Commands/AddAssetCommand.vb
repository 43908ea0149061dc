' Adding one asset to a shared observable collection becomes an undoable step. Execute appends the
' asset to the end, Undo takes it out again, and the pair can be replayed repeatedly.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces

Namespace Services.Commands

    Public Class AddAssetCommand
        Implements IUndoableCommand

        Private ReadOnly _assets As ObservableCollection(Of Asset)
        Private ReadOnly _asset As Asset

        Public Sub New(assets As ObservableCollection(Of Asset), asset As Asset)
            _assets = assets
            _asset = asset
        End Sub

        Public ReadOnly Property Description As String Implements IUndoableCommand.Description
            Get
                Return $"Add asset ""{_asset.Name}"""
            End Get
        End Property

        Public Sub Execute() Implements IUndoableCommand.Execute
            ' The Contains guard stops a repeated Execute, as on redo, from adding the same asset
            ' twice.
            If Not _assets.Contains(_asset) Then
                _assets.Add(_asset)
            End If
        End Sub

        Public Sub Undo() Implements IUndoableCommand.Undo
            ' Remove returns False when the asset is absent, so this is harmless if Execute added
            ' nothing.
            _assets.Remove(_asset)
        End Sub

    End Class

End Namespace
