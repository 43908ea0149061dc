' Keeps one note as a bindable object, and each setter passes its field, value and NameOf name to
' SetProperty. Both dates start at the day of creation. Nothing here moves ModifiedDate when Title
' or Content change, so callers that want it to track edits must set it themselves.
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class Note
        Inherits ObservableObject

        Private _id As Guid = Guid.NewGuid()
        Private _title As String = String.Empty
        Private _content As String = String.Empty
        ''' <summary>
        ''' Both dates default to Date.Today at construction, so a new note starts with equal
        ''' created and modified dates.
        ''' </summary>
        Private _createdDate As Date = Date.Today
        Private _modifiedDate As Date = Date.Today
        Private _tags As List(Of String) = New List(Of String)()
        Private _isPinned As Boolean

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                SetProperty(_id, Value, NameOf(Id))
            End Set
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set
                SetProperty(_title, Value, NameOf(Title))
            End Set
        End Property

        Public Property Content As String
            Get
                Return _content
            End Get
            Set
                SetProperty(_content, Value, NameOf(Content))
            End Set
        End Property

        Public Property CreatedDate As Date
            Get
                Return _createdDate
            End Get
            Set
                SetProperty(_createdDate, Value, NameOf(CreatedDate))
            End Set
        End Property

        Public Property ModifiedDate As Date
            Get
                Return _modifiedDate
            End Get
            Set
                SetProperty(_modifiedDate, Value, NameOf(ModifiedDate))
            End Set
        End Property

        ''' <summary>
        ''' Tags is a plain List, so in-place edits skip the setter and raise no change notice.
        ''' </summary>
        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set
                SetProperty(_tags, Value, NameOf(Tags))
            End Set
        End Property

        Public Property IsPinned As Boolean
            Get
                Return _isPinned
            End Get
            Set
                SetProperty(_isPinned, Value, NameOf(IsPinned))
            End Set
        End Property

    End Class

End Namespace
