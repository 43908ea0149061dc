Imports Phantom_Planner.Helpers

Namespace Models

    ''' <summary>
    ''' Holds one subtask's identity, title, completion flag and sort position, each exposed through
    ''' a property whose setter passes its backing field, the new value and the property's name to
    ''' the inherited SetProperty.
    ''' </summary>
    Public Class SubTask
        Inherits ObservableObject

        ''' <summary>
        ''' A fresh Guid is assigned when the object is constructed, so new instances start with
        ''' distinct ids until Id is set explicitly.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        ''' <summary>
        ''' Starts empty rather than Nothing, so reading Title before any assignment yields a usable
        ''' string.
        ''' </summary>
        Private _title As String = String.Empty
        Private _isCompleted As Boolean
        ''' <summary>
        ''' Defaults to 0. No ordering is enforced here.
        ''' </summary>
        Private _sortOrder As Integer

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                ' NameOf keeps the name passed to SetProperty in step with the property if it is
                ' ever renamed; the other setters follow the same pattern.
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

        Public Property IsCompleted As Boolean
            Get
                Return _isCompleted
            End Get
            Set
                SetProperty(_isCompleted, Value, NameOf(IsCompleted))
            End Set
        End Property

        Public Property SortOrder As Integer
            Get
                Return _sortOrder
            End Get
            Set
                SetProperty(_sortOrder, Value, NameOf(SortOrder))
            End Set
        End Property

    End Class

End Namespace
