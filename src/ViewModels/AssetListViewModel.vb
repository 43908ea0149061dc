' Keeps a filtered, name-sorted list of the current project's assets for a list screen, and lets
' the user add, edit, delete and bulk-import assets. Each filter setter and each change to the
' asset list ends by calling ApplyFilters. ApplyFilters rebuilds FilteredAssets as a new
' collection from the project service's current project instead of editing it in place. Changes go
' through the dialog service's asset editor or a file picker, and each accepted change marks the
' project dirty. The filter fields are shared by the setters, OnClearFilters and ApplyFilters.
Imports System.Collections.ObjectModel
Imports Microsoft.Win32
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class AssetListViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _dialogService As IDialogService

    Private _filteredAssets As ObservableCollection(Of Asset)
    Private _selectedAsset As Asset
    Private _searchText As String = String.Empty
    ''' <summary>
    ''' A filter left at Nothing (or an empty department) means that field is not filtered at all.
    ''' </summary>
    Private _filterType As AssetType? = Nothing
    Private _filterStatus As AssetStatus? = Nothing
    Private _filterDepartment As String = Nothing
    Private _isGalleryView As Boolean

    ''' <summary>
    ''' Only a Guid parameter changes the selection; if no asset has that ID, FirstOrDefault returns
    ''' Nothing and the selection is cleared.
    ''' </summary>
    Public Overrides Sub OnNavigatedTo(parameter As Object)
        ' Deep-link by asset ID.
        If TypeOf parameter Is Guid Then
            Dim assetId As Guid = CType(parameter, Guid)
            SelectedAsset = _projectService.CurrentProject.Assets.FirstOrDefault(Function(a) a.Id = assetId)
        End If
    End Sub

    Public Sub New(projectService As IProjectService, dialogService As IDialogService)
        _projectService = projectService
        _dialogService = dialogService

        _filteredAssets = New ObservableCollection(Of Asset)()

        ' Fills the list at once; with no project loaded this yields an empty collection.
        ApplyFilters()
    End Sub

    Public Property FilteredAssets As ObservableCollection(Of Asset)
        Get
            Return _filteredAssets
        End Get
        Set(value As ObservableCollection(Of Asset))
            SetProperty(_filteredAssets, value)
        End Set
    End Property

    Public Property SelectedAsset As Asset
        Get
            Return _selectedAsset
        End Get
        Set(value As Asset)
            SetProperty(_selectedAsset, value)
        End Set
    End Property

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            ' SetProperty returns True only when the value actually differs, so assigning the same
            ' text again does not rerun the query.
            If SetProperty(_searchText, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterType As AssetType?
        Get
            Return _filterType
        End Get
        Set(value As AssetType?)
            If SetProperty(_filterType, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterStatus As AssetStatus?
        Get
            Return _filterStatus
        End Get
        Set(value As AssetStatus?)
            If SetProperty(_filterStatus, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property FilterDepartment As String
        Get
            Return _filterDepartment
        End Get
        Set(value As String)
            If SetProperty(_filterDepartment, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

    Public Property IsGalleryView As Boolean
        Get
            Return _isGalleryView
        End Get
        Set(value As Boolean)
            SetProperty(_isGalleryView, value)
        End Set
    End Property

    ''' <summary>
    ''' Built anew on each read; the leading empty entry stands for "all departments", because
    ''' ApplyFilters ignores an empty FilterDepartment.
    ''' </summary>
    Public ReadOnly Property AvailableDepartments As ObservableCollection(Of String)
        Get
            Dim result As New ObservableCollection(Of String)()
            result.Add(String.Empty)

            If _projectService.IsProjectLoaded Then
                For Each dept In _projectService.CurrentProject.Settings.Departments
                    result.Add(dept)
                Next
            End If

            Return result
        End Get
    End Property

    Public ReadOnly Property AddAssetCommand As RelayCommand
        Get
            ' Each read of a command property returns a new RelayCommand instance.
            Return New RelayCommand(Sub(param) OnAddAsset())
        End Get
    End Property

    Public ReadOnly Property EditAssetCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param)
                                        ' An asset passed as the command parameter takes
                                        ' precedence; otherwise the selected asset is used, and
                                        ' nothing happens when both are Nothing.
                                        Dim asset = TryCast(param, Asset)
                                        If asset Is Nothing Then asset = _selectedAsset
                                        If asset IsNot Nothing Then OnEditAsset(asset)
                                    End Sub)
        End Get
    End Property

    Public ReadOnly Property DeleteAssetCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param)
                                        Dim asset = TryCast(param, Asset)
                                        If asset Is Nothing Then asset = _selectedAsset
                                        If asset IsNot Nothing Then OnDeleteAsset(asset)
                                    End Sub)
        End Get
    End Property

    Public ReadOnly Property BulkImportCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnBulkImport())
        End Get
    End Property

    Public ReadOnly Property ClearFiltersCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnClearFilters())
        End Get
    End Property

    ' OnAddAsset
    Private Sub OnAddAsset()
        If Not _projectService.IsProjectLoaded Then Return

        ' The asset is only added to the project if the editor returns True, so cancelling
        ' discards it.
        Dim newAsset = New Asset() With {.Name = "New Asset"}

        If _dialogService.ShowAssetEditor(newAsset) Then
            _projectService.CurrentProject.Assets.Add(newAsset)
            _projectService.MarkDirty()
            ApplyFilters()
        End If
    End Sub

    ' OnEditAsset
    Private Sub OnEditAsset(asset As Asset)
        ' The editor works on the asset in place; the filter is rerun because edited fields can
        ' move the asset out of the filter or change its sort position.
        If _dialogService.ShowAssetEditor(asset) Then
            _projectService.MarkDirty()
            ApplyFilters()
        End If
    End Sub

    ' OnDeleteAsset
    Private Sub OnDeleteAsset(asset As Asset)

        ' For example, a name of Hero gives "Hero" in quotes, while an empty name gives the words
        ' this asset.
        Dim displayName = If(String.IsNullOrEmpty(asset.Name), "this asset", $"""{asset.Name}""")

        If Not _dialogService.ShowConfirmation(
            "Delete Asset",
            $"Are you sure you want to delete {displayName}? It will be unlinked from all tasks.") Then
            Return
        End If

        ' Task links are removed before the asset itself, so no task keeps the ID of a deleted
        ' asset.
        For Each task In _projectService.CurrentProject.Tasks
            task.AssetIds.Remove(asset.Id)
        Next

        _projectService.CurrentProject.Assets.Remove(asset)
        _projectService.MarkDirty()
        ApplyFilters()
    End Sub

    Private Sub OnBulkImport()
        If Not _projectService.IsProjectLoaded Then Return

        Dim dialog As New OpenFileDialog()
        dialog.Multiselect = True
        dialog.Title = "Select Files to Import"
        ' Entries come in label|pattern pairs; the first pair, All Files, is the one selected when
        ' the dialog opens.
        dialog.Filter = "All Files (*.*)|*.*|Images (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|Audio (*.mp3;*.wav;*.ogg)|*.mp3;*.wav;*.ogg|Video (*.mp4;*.avi;*.mov)|*.mp4;*.avi;*.mov"

        ' ShowDialog returns a nullable Boolean, so the comparison is True only when the user
        ' confirmed, not when it returns False or Nothing.
        If dialog.ShowDialog() = True Then
            For Each filePath In dialog.FileNames
                Dim fileName = System.IO.Path.GetFileNameWithoutExtension(filePath)
                ' Lowercasing lets ".PNG" match the cases in GuessAssetType; a file without an
                ' extension gets an empty string and so the type Other.
                Dim extension = System.IO.Path.GetExtension(filePath).ToLower()
                Dim assetType = GuessAssetType(extension)

                Dim newAsset = New Asset() With {
                .Name = fileName,
                .FilePath = filePath,
                .AssetType = assetType,
                .Status = AssetStatus.Planned
            }

                _projectService.CurrentProject.Assets.Add(newAsset)
            Next

            ' The project is marked dirty and the list rebuilt once after the loop, not once per
            ' file.
            _projectService.MarkDirty()
            ApplyFilters()
        End If
    End Sub

    Private Sub OnClearFilters()
        ' Fields are written directly instead of through the setters, so ApplyFilters runs once
        ' rather than up to four times; PropertyChanged is raised by hand so bound controls still
        ' reset.
        _searchText = String.Empty
        OnPropertyChanged(NameOf(SearchText))
        _filterType = Nothing
        OnPropertyChanged(NameOf(FilterType))
        _filterStatus = Nothing
        OnPropertyChanged(NameOf(FilterStatus))
        _filterDepartment = Nothing
        OnPropertyChanged(NameOf(FilterDepartment))
        ApplyFilters()
    End Sub

    Private Sub ApplyFilters()
        ' With no project there is nothing to filter, so the view shows an empty list.
        If Not _projectService.IsProjectLoaded Then
            FilteredAssets = New ObservableCollection(Of Asset)()
            Return
        End If

        Dim query = _projectService.CurrentProject.Assets.AsEnumerable()

        If Not String.IsNullOrWhiteSpace(SearchText) Then
            ' Both sides are lowercased for a case-insensitive substring match, so "tree" matches
            ' an asset named OakTree in its name, description or file path.
            Dim searchLower = SearchText.ToLower()
            query = query.Where(Function(a)
                                    Return a.Name.ToLower().Contains(searchLower) OrElse
                                           a.Description.ToLower().Contains(searchLower) OrElse
                                           a.FilePath.ToLower().Contains(searchLower)
                                End Function)
        End If

        ' Each Where narrows the previous query; nothing is evaluated until the collection is
        ' built from the sorted query at the end.
        If FilterType.HasValue Then
            query = query.Where(Function(a) a.AssetType = FilterType.Value)
        End If

        If FilterStatus.HasValue Then
            query = query.Where(Function(a) a.Status = FilterStatus.Value)
        End If

        If Not String.IsNullOrEmpty(FilterDepartment) Then
            ' The department must match as a whole string, ignoring case.
            query = query.Where(Function(a) String.Equals(a.Department, FilterDepartment, StringComparison.OrdinalIgnoreCase))
        End If

        ' The result is always sorted by Name, whichever filters applied.
        FilteredAssets = New ObservableCollection(Of Asset)(query.OrderBy(Function(a) a.Name))
    End Sub

    ''' <summary>
    ''' Expects a lowercase extension with its leading dot, as produced in OnBulkImport; for example
    ''' ".wav" gives Audio and an unlisted ".xyz" gives Other.
    ''' </summary>
    Private Shared Function GuessAssetType(ext As String) As AssetType
        Select Case ext
            Case ".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tiff", ".webp", ".psd", ".ai", ".svg"
                Return AssetType.ConceptArt
            Case ".fbx", ".obj", ".blend", ".3ds", ".dae"
                Return AssetType.Model3D
            Case ".mp3", ".wav", ".ogg", ".flac", ".aac"
                Return AssetType.Audio
            Case ".mp4", ".avi", ".mov", ".mkv", ".wmv"
                Return AssetType.Video
            Case ".ttf", ".otf", ".woff"
                Return AssetType.Font
            Case ".pdf", ".docx", ".doc", ".txt", ".md"
                Return AssetType.Document
            Case ".gd", ".cs", ".vb", ".py", ".lua", ".js"
                Return AssetType.Script
            Case Else
                Return AssetType.Other
        End Select
    End Function

End Class
End Namespace
