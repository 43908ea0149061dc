' Describes one person as a bindable object built on ObservableObject, and each setter forwards
' the field, new value and NameOf name to SetProperty. Pay rates and the availability window are
' nullable, so "not set" is a separate state from zero or from any particular date. No property
' checks its value against another: both rates may be set at once, and AvailableFrom may fall
' after AvailableTo.
Imports Phantom_Planner.Helpers

Namespace Models

    Public Class Person
        Inherits ObservableObject

        ''' <summary>
        ''' A new Guid is made for each instance. Assigning Id replaces it, and nothing here stops
        ''' two people from sharing one.
        ''' </summary>
        Private _id As Guid = Guid.NewGuid()
        ''' <summary>
        ''' The text fields start as empty strings rather than Nothing, so reading them on a new
        ''' person gives "".
        ''' </summary>
        Private _firstName As String = String.Empty
        Private _lastName As String = String.Empty
        Private _role As String = String.Empty
        Private _department As String = String.Empty
        Private _email As String = String.Empty
        Private _phone As String = String.Empty
        ''' <summary>
        ''' HourlyRate and DailyRate are independent Decimal? values. Nothing means no rate is
        ''' recorded, which is different from a rate of 0.
        ''' </summary>
        Private _hourlyRate As Decimal?
        Private _dailyRate As Decimal?
        Private _avatarPath As String = String.Empty
        ''' <summary>
        ''' This starts as True, so a newly created person counts as active until IsActive is
        ''' cleared.
        ''' </summary>
        Private _isActive As Boolean = True
        ''' <summary>
        ''' Nothing on either end leaves that side of the availability range open, and no order
        ''' between the two dates is enforced.
        ''' </summary>
        Private _availableFrom As Date?
        Private _availableTo As Date?
        Private _notes As String = String.Empty
        Private _tags As List(Of String) = New List(Of String)()

        Public Property Id As Guid
            Get
                Return _id
            End Get
            Set
                SetProperty(_id, Value, NameOf(Id))
            End Set
        End Property

        Public Property FirstName As String
            Get
                Return _firstName
            End Get
            Set
                SetProperty(_firstName, Value, NameOf(FirstName))
            End Set
        End Property

        Public Property LastName As String
            Get
                Return _lastName
            End Get
            Set
                SetProperty(_lastName, Value, NameOf(LastName))
            End Set
        End Property

        Public Property Role As String
            Get
                Return _role
            End Get
            Set
                SetProperty(_role, Value, NameOf(Role))
            End Set
        End Property

        Public Property Department As String
            Get
                Return _department
            End Get
            Set
                SetProperty(_department, Value, NameOf(Department))
            End Set
        End Property

        Public Property Email As String
            Get
                Return _email
            End Get
            Set
                SetProperty(_email, Value, NameOf(Email))
            End Set
        End Property

        Public Property Phone As String
            Get
                Return _phone
            End Get
            Set
                SetProperty(_phone, Value, NameOf(Phone))
            End Set
        End Property

        Public Property HourlyRate As Decimal?
            Get
                Return _hourlyRate
            End Get
            Set
                SetProperty(_hourlyRate, Value, NameOf(HourlyRate))
            End Set
        End Property

        Public Property DailyRate As Decimal?
            Get
                Return _dailyRate
            End Get
            Set
                SetProperty(_dailyRate, Value, NameOf(DailyRate))
            End Set
        End Property

        Public Property AvatarPath As String
            Get
                Return _avatarPath
            End Get
            Set
                SetProperty(_avatarPath, Value, NameOf(AvatarPath))
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return _isActive
            End Get
            Set
                SetProperty(_isActive, Value, NameOf(IsActive))
            End Set
        End Property

        Public Property AvailableFrom As Date?
            Get
                Return _availableFrom
            End Get
            Set
                SetProperty(_availableFrom, Value, NameOf(AvailableFrom))
            End Set
        End Property

        Public Property AvailableTo As Date?
            Get
                Return _availableTo
            End Get
            Set
                SetProperty(_availableTo, Value, NameOf(AvailableTo))
            End Set
        End Property

        Public Property Notes As String
            Get
                Return _notes
            End Get
            Set
                SetProperty(_notes, Value, NameOf(Notes))
            End Set
        End Property

        ''' <summary>
        ''' Adding a tag to the existing list does not run this setter, so no PropertyChanged for
        ''' Tags follows an in-place edit.
        ''' </summary>
        Public Property Tags As List(Of String)
            Get
                Return _tags
            End Get
            Set
                SetProperty(_tags, Value, NameOf(Tags))
            End Set
        End Property

    End Class

End Namespace
