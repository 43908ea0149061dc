' Backs an edit dialog for a single Asset. The constructor copies the asset's fields into local
' properties and builds lookup lists from the loaded project, the view binds to those copies, and
' only OnSave writes them back to the asset, so cancelling leaves the asset untouched. Both save
' and cancel set DialogResult and then call CloseAction, which the view supplies to close itself.
' Changing FilePath, by typing or browsing, refreshes the preview and file-type icon through
' LoadPreview.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Imaging
Imports Phantom_Planner.Helpers
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class AssetDetailViewModel
    Inherits ViewModelBase

    Private ReadOnly _asset As Asset
    Private ReadOnly _projectService As IProjectService

    ''' <summary>
    ''' True if user confirmed the edits, False if cancelled.
    ''' Set just before the view closes the dialog.
    ''' </summary>
    Public ReadOnly Property DialogResult As Boolean = False

    ' --- Editable fields (local copies) ---

    Private _name As String
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            SetProperty(_name, value)
        End Set
    End Property

    Private _assetType As AssetType
    Public Property SelectedAssetType As AssetType
        Get
            Return _assetType
        End Get
        Set(value As AssetType)
            SetProperty(_assetType, value)
        End Set
    End Property

    Private _filePath As String
    ''' <summary>
    ''' LoadPreview runs only when SetProperty reports a change, so assigning the same path again
    ''' does not reload the thumbnail.
    ''' </summary>
    Public Property FilePath As String
        Get
            Return _filePath
        End Get
        Set(value As String)
            ' The preview follows the path, whether browsed or typed.
            If SetProperty(_filePath, value) Then LoadPreview()
        End Set
    End Property

    Private _status As AssetStatus
    Public Property SelectedStatus As AssetStatus
        Get
            Return _status
        End Get
        Set(value As AssetStatus)
            SetProperty(_status, value)
        End Set
    End Property

    Private _version As String
    Public Property Version As String
        Get
            Return _version
        End Get
        Set(value As String)
            SetProperty(_version, value)
        End Set
    End Property

    Private _description As String
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            SetProperty(_description, value)
        End Set
    End Property

    Private _department As String
    Public Property Department As String
        Get
            Return _department
        End Get
        Set(value As String)
            SetProperty(_department, value)
        End Set
    End Property

    Private _assignedToId As Guid?
    Public Property AssignedToId As Guid?
        Get
            Return _assignedToId
        End Get
        Set(value As Guid?)
            SetProperty(_assignedToId, value)
        End Set
    End Property

    ''' <summary>Tags entered as comma-separated text.</summary>
    Private _tagsText As String
    Public Property TagsText As String
        Get
            Return _tagsText
        End Get
        Set(value As String)
            SetProperty(_tagsText, value)
        End Set
    End Property

    ''' <summary>Tasks that link to this asset (read-only list).</summary>
    Private _linkedTasks As ObservableCollection(Of TaskItem)
    Public Property LinkedTasks As ObservableCollection(Of TaskItem)
        Get
            Return _linkedTasks
        End Get
        Set(value As ObservableCollection(Of TaskItem))
            SetProperty(_linkedTasks, value)
        End Set
    End Property

    ''' <summary>Available people for assignee dropdown.</summary>
    Private _availablePeople As ObservableCollection(Of Person)
    Public Property AvailablePeople As ObservableCollection(Of Person)
        Get
            Return _availablePeople
        End Get
        Set(value As ObservableCollection(Of Person))
            SetProperty(_availablePeople, value)
        End Set
    End Property

    ''' <summary>Available departments for dropdown.</summary>
    Private _availableDepartments As ObservableCollection(Of String)
    Public Property AvailableDepartments As ObservableCollection(Of String)
        Get
            Return _availableDepartments
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_availableDepartments, value)
        End Set
    End Property

    Public ReadOnly Property AssetTypes As AssetType()
        Get
            ' Builds a fresh array of all AssetType values on each read, for the type dropdown.
            Return [Enum].GetValues(GetType(AssetType)).Cast(Of AssetType)().ToArray()
        End Get
    End Property

    Public ReadOnly Property AssetStatuses As AssetStatus()
        Get
            Return [Enum].GetValues(GetType(AssetStatus)).Cast(Of AssetStatus)().ToArray()
        End Get
    End Property

    ''' <summary>Preview content for the asset (image, text, etc.).</summary>
    Private _previewContent As BitmapSource
    Public Property PreviewContent As BitmapSource
        Get
            Return _previewContent
        End Get
        Set(value As BitmapSource)
            SetProperty(_previewContent, value)
        End Set
    End Property

    ''' <summary>Icon for file type (emoji/text).</summary>
    Private _fileTypeIcon As String = "📄"
    Public Property FileTypeIcon As String
        Get
            Return _fileTypeIcon
        End Get
        Set(value As String)
            SetProperty(_fileTypeIcon, value)
        End Set
    End Property

    Public Sub LoadPreview()
        ' A non-image path clears PreviewContent, so a thumbnail from the previous path does not
        ' linger. The icon is refreshed in both branches.
        If ThumbnailHelper.IsImageFile(FilePath) Then
            PreviewContent = ThumbnailHelper.GetThumbnail(FilePath, 300)
        Else
            PreviewContent = Nothing
        End If
        FileTypeIcon = ThumbnailHelper.GetFileTypeIcon(FilePath)
    End Sub

    Private _saveCommand As RelayCommand
    Public ReadOnly Property SaveCommand As RelayCommand
        Get
            ' Created lazily once per instance. Save is enabled only while Name has non-whitespace
            ' text, which matches the rule in ValidateProperty.
            If _saveCommand Is Nothing Then
                _saveCommand = New RelayCommand(
                    Sub(param) OnSave(),
                    Function(param) Not String.IsNullOrWhiteSpace(Name))
            End If
            Return _saveCommand
        End Get
    End Property

    Private _cancelCommand As RelayCommand
    Public ReadOnly Property CancelCommand As RelayCommand
        Get
            If _cancelCommand Is Nothing Then
                _cancelCommand = New RelayCommand(Sub(param) OnCancel(), Nothing)
            End If
            Return _cancelCommand
        End Get
    End Property

    Private _browseFileCommand As RelayCommand
    Public ReadOnly Property BrowseFileCommand As RelayCommand
        Get
            If _browseFileCommand Is Nothing Then
                _browseFileCommand = New RelayCommand(Sub(param) OnBrowseFile(), Nothing)
            End If
            Return _browseFileCommand
        End Get
    End Property

    Public Property CloseAction As Action

    ''' <summary>
    ''' Fields are assigned directly rather than through the properties, so construction raises no
    ''' change notifications and does not run LoadPreview. PreviewContent stays Nothing and
    ''' FileTypeIcon keeps its default until LoadPreview is called.
    ''' </summary>
    Public Sub New(asset As Asset, projectService As IProjectService)
        _asset = asset
        _projectService = projectService

        ' Populate local copies
        _name = asset.Name
        _assetType = asset.AssetType
        _filePath = asset.FilePath
        _status = asset.Status
        _version = asset.Version
        _description = asset.Description
        _department = asset.Department
        _assignedToId = asset.AssignedToId
        ' Tags are joined with ", " so that OnSave's split-and-trim yields the same list when the
        ' text is left alone. A null Tags list becomes empty text.
        _tagsText = If(asset.Tags IsNot Nothing, String.Join(", ", asset.Tags), String.Empty)

        ' Build links
        BuildLinkedTasks()
        ' Each lookup list is a snapshot copied from the project at construction, so later project
        ' changes are not reflected.
        BuildAvailablePeople()
        BuildAvailableDepartments()
    End Sub

    Private Sub OnSave()
        ' Write back to the asset object
        _asset.Name = Name
        _asset.AssetType = SelectedAssetType
        _asset.FilePath = FilePath
        _asset.Status = SelectedStatus
        _asset.Version = Version
        _asset.Description = Description
        _asset.Department = Department
        _asset.AssignedToId = AssignedToId
        ' DateTime.Today stores the date with midnight as the time.
        _asset.ModifiedDate = DateTime.Today

        ' Parse tags
        If Not String.IsNullOrWhiteSpace(TagsText) Then
            ' Items are trimmed and empty ones discarded, so " a, ,b ," becomes ["a", "b"]. Empty
            ' or whitespace-only text saves an empty list rather than Nothing.
            _asset.Tags = TagsText.Split(","c).Select(Function(t) t.Trim()).Where(Function(t) Not String.IsNullOrEmpty(t)).ToList()
        Else
            _asset.Tags = New List(Of String)()
        End If

        ' Set before CloseAction runs, so code reacting to the close already sees the result.
        ' Because it is written through the backing field, it raises no change notification.
        _DialogResult = True
        CloseAction?.Invoke()
    End Sub

    Private Sub OnCancel()
        ' Nothing is written to the asset on cancel, and the edits in the local copies are
        ' discarded.
        _DialogResult = False
        CloseAction?.Invoke()
    End Sub

    Private Sub OnBrowseFile()
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "All Files (*.*)|*.*",
            .Title = "Select Asset File"
        }
        ' ShowDialog returns a nullable Boolean, so "= True" treats both a cancel and Nothing as
        ' no selection. A chosen file goes through the FilePath setter, which refreshes the
        ' preview.
        If dialog.ShowDialog() = True Then
            FilePath = dialog.FileName
        End If
    End Sub

    Private Sub BuildLinkedTasks()
        _linkedTasks = New ObservableCollection(Of TaskItem)()
        ' With no project loaded, the collection stays empty rather than Nothing, so bindings
        ' still get a list.
        If _projectService.IsProjectLoaded Then
            For Each task As TaskItem In _projectService.CurrentProject.Tasks
                ' Tasks without an AssetIds list are skipped; a task counts as linked when its
                ' list contains this asset's Id.
                If task.AssetIds IsNot Nothing AndAlso task.AssetIds.Contains(_asset.Id) Then
                    _linkedTasks.Add(task)
                End If
            Next
        End If
    End Sub

    Private Sub BuildAvailablePeople()
        _availablePeople = New ObservableCollection(Of Person)()
        If _projectService.IsProjectLoaded Then
            For Each person As Person In _projectService.CurrentProject.People
                _availablePeople.Add(person)
            Next
        End If
    End Sub

    Private Sub BuildAvailableDepartments()
        _availableDepartments = New ObservableCollection(Of String)()
        If _projectService.IsProjectLoaded Then
            ' Department names come only from the project settings. The asset's current Department
            ' is not added if that list lacks it.
            For Each dept As String In _projectService.CurrentProject.Settings.Departments
                _availableDepartments.Add(dept)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only Name is validated; every other property name returns Nothing.
    ''' </summary>
    Protected Overrides Function ValidateProperty(propertyName As String) As String
        Select Case propertyName
            Case NameOf(Name)
                If String.IsNullOrWhiteSpace(Name) Then Return "Asset name is required."
        End Select
        Return Nothing
    End Function
End Class
End Namespace
