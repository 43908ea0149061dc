' Holds one tracked asset as a bindable record. Each property writes through the inherited
' SetProperty so bound views can react to edits. The constructor gives every new instance a fresh
' identity, today's date and empty lists. Links to people and tasks are stored as Guid values
' rather than object references.
Imports Phantom_Planner.Models.Enums

Namespace Models

    ''' <summary>
    ''' Tracks deliverables such as character rigs, storyboards, and build files.
    ''' </summary>
    Public Class Asset
        Inherits Helpers.ObservableObject

        ''' <summary>
        ''' Generated in the constructor, but the public setter allows it to be replaced afterwards.
        ''' </summary>
        Private _id As Guid
        ''' <summary>
        ''' The string fields start as String.Empty rather than Nothing, and they only become
        ''' Nothing if a caller assigns it.
        ''' </summary>
        Private _name As String = String.Empty
        ''' <summary>
        ''' A new asset defaults to type Other and, below, to status Planned.
        ''' </summary>
        Private _assetType As AssetType = AssetType.Other
        Private _filePath As String = String.Empty
        Private _thumbnailPath As String = String.Empty
        Private _status As AssetStatus = AssetStatus.Planned
        ''' <summary>
        ''' Stored as free text, so nothing here compares or orders versions numerically.
        ''' </summary>
        Private _version As String = String.Empty
        Private _description As String = String.Empty
        ''' <summary>
        ''' Both dates come from Date.Today, so they carry no time of day.
        ''' </summary>
        Private _createdDate As Date
        ''' <summary>
        ''' Nothing in this class refreshes ModifiedDate when another property changes; a caller has
        ''' to set it explicitly.
        ''' </summary>
        Private _modifiedDate As Date
        ''' <summary>
        ''' Nullable, and Nothing until a value is assigned.
        ''' </summary>
        Private _assignedToId As Guid?
        ''' <summary>
        ''' A plain List rather than an observable collection: adding or removing items raises no
        ''' change notification, and only assigning a whole new list goes through SetProperty.
        ''' </summary>
        Private _tags As List(Of String)
        ''' <summary>
        ''' Holds task Guid values only; nothing here checks that those ids exist.
        ''' </summary>
        Private _linkedTaskIds As List(Of Guid)
        Private _department As String = String.Empty

        ''' <summary>
        ''' The lists are created here, so Tags and LinkedTaskIds start empty rather than Nothing.
        ''' </summary>
        Public Sub New()
            _id = Guid.NewGuid()
            _createdDate = Date.Today
            _modifiedDate = Date.Today
            _tags = New List(Of String)()
            _linkedTaskIds = New List(Of Guid)()
        End Sub

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set(value As Guid)
                SetProperty(_id, value, NameOf(Id))
            End Set
        End Property

        Public Property Name As String
            Get
                Return _name
            End Get
            Set(value As String)
                SetProperty(_name, value, NameOf(Name))
            End Set
        End Property

        Public Property AssetType As AssetType
            Get
                Return _assetType
            End Get
            Set(value As AssetType)
                SetProperty(_assetType, value, NameOf(AssetType))
            End Set
        End Property

        Public Property FilePath As String
            Get
                Return _filePath
            End Get
            Set(value As String)
                SetProperty(_filePath, value, NameOf(FilePath))
            End Set
        End Property

        Public Property ThumbnailPath As String
            Get
                Return _thumbnailPath
            End Get
            Set(value As String)
                SetProperty(_thumbnailPath, value, NameOf(ThumbnailPath))
            End Set
        End Property

        Public Property Status As AssetStatus
            Get
                Return _status
            End Get
            Set(value As AssetStatus)
                SetProperty(_status, value, NameOf(Status))
            End Set
        End Property

        Public Property Version As String
            Get
                Return _version
            End Get
            Set(value As String)
                SetProperty(_version, value, NameOf(Version))
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                SetProperty(_description, value, NameOf(Description))
            End Set
        End Property

        Public Property CreatedDate As Date
            Get
                Return _createdDate
            End Get
            Set(value As Date)
                SetProperty(_createdDate, value, NameOf(CreatedDate))
            End Set
        End Property

        Public Property ModifiedDate As Date
            Get
                Return _modifiedDate
            End Get
            Set(value As Date)
                SetProperty(_modifiedDate, value, NameOf(ModifiedDate))
            End Set
        End Property

        Public Property AssignedToId As Guid?
            Get
                Return _assignedToId
            End Get
            Set(value As Guid?)
                SetProperty(_assignedToId, value, NameOf(AssignedToId))
            End Set
        End Property

        Public Property Tags As List(Of String)
            Get
                ' Returns the live list, so edits a caller makes to it change this asset directly.
                Return _tags
            End Get
            Set(value As List(Of String))
                SetProperty(_tags, value, NameOf(Tags))
            End Set
        End Property

        Public Property LinkedTaskIds As List(Of Guid)
            Get
                Return _linkedTaskIds
            End Get
            Set(value As List(Of Guid))
                SetProperty(_linkedTaskIds, value, NameOf(LinkedTaskIds))
            End Set
        End Property

        Public Property Department As String
            Get
                Return _department
            End Get
            Set(value As String)
                SetProperty(_department, value, NameOf(Department))
            End Set
        End Property

    End Class

End Namespace
