' Backs a dialog that edits one Person record. The constructor copies the person's fields into
' this view model's own backing fields, joins the tags into comma-separated text, and snapshots
' the assigned tasks and the department choices from the project service. Edits stay here until
' Save writes every field back to the Person, rebuilds the tag list, sets DialogResult to True and
' calls CloseAction. Cancel leaves the Person unchanged and reports False. The view must set
' CloseAction for either command to close the window, and Save is enabled only while FirstName is
' not blank, matching the validation rule.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Microsoft.Win32
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class PersonDetailViewModel
    Inherits ViewModelBase

    ' === Fields ===
    Private ReadOnly _person As Models.Person
    Private ReadOnly _projectService As IProjectService
    ''' <summary>
    ''' Starts as False, so a dialog closed by any path other than Save reports False to the caller.
    ''' </summary>
    Private _dialogResult As Boolean = False

    ' === Properties ===

    ' Result
    Public ReadOnly Property DialogResult As Boolean
        Get
            Return _dialogResult
        End Get
    End Property

    ' Basic Info
    Private _firstName As String
    Public Property FirstName As String
        Get
            Return _firstName
        End Get
        Set(value As String)
            SetProperty(_firstName, value)
        End Set
    End Property

    Private _lastName As String
    Public Property LastName As String
        Get
            Return _lastName
        End Get
        Set(value As String)
            SetProperty(_lastName, value)
        End Set
    End Property

    Private _role As String
    Public Property Role As String
        Get
            Return _role
        End Get
        Set(value As String)
            SetProperty(_role, value)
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

    ' Contact Info
    Private _email As String
    Public Property Email As String
        Get
            Return _email
        End Get
        Set(value As String)
            SetProperty(_email, value)
        End Set
    End Property

    Private _phone As String
    Public Property Phone As String
        Get
            Return _phone
        End Get
        Set(value As String)
            SetProperty(_phone, value)
        End Set
    End Property

    ' Rates
    Private _hourlyRate As Decimal?
    Public Property HourlyRate As Decimal?
        Get
            Return _hourlyRate
        End Get
        Set(value As Decimal?)
            SetProperty(_hourlyRate, value)
        End Set
    End Property

    Private _dailyRate As Decimal?
    Public Property DailyRate As Decimal?
        Get
            Return _dailyRate
        End Get
        Set(value As Decimal?)
            SetProperty(_dailyRate, value)
        End Set
    End Property

    ' Avatar
    Private _avatarPath As String
    Public Property AvatarPath As String
        Get
            Return _avatarPath
        End Get
        Set(value As String)
            SetProperty(_avatarPath, value)
        End Set
    End Property

    ' Availability
    Private _isActive As Boolean
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            SetProperty(_isActive, value)
        End Set
    End Property

    Private _availableFrom As Date?
    Public Property AvailableFrom As Date?
        Get
            Return _availableFrom
        End Get
        Set(value As Date?)
            SetProperty(_availableFrom, value)
        End Set
    End Property

    Private _availableTo As Date?
    Public Property AvailableTo As Date?
        Get
            Return _availableTo
        End Get
        Set(value As Date?)
            SetProperty(_availableTo, value)
        End Set
    End Property

    ' Notes
    Private _notes As String
    Public Property Notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            SetProperty(_notes, value)
        End Set
    End Property

    ' Tags (as text for editing)
    Private _tagsText As String
    Public Property TagsText As String
        Get
            Return _tagsText
        End Get
        Set(value As String)
            SetProperty(_tagsText, value)
        End Set
    End Property

    ' Assigned Tasks (read-only)
    Private _assignedTasks As ObservableCollection(Of TaskItem)
    Public Property AssignedTasks As ObservableCollection(Of TaskItem)
        Get
            Return _assignedTasks
        End Get
        Set(value As ObservableCollection(Of TaskItem))
            SetProperty(_assignedTasks, value)
        End Set
    End Property

    ' Computed logged hours from assigned tasks
    Public ReadOnly Property LoggedHours As Double
        Get
            ' Sums ActualHours over the assigned tasks and skips tasks with no value. For example,
            ' tasks with 2.5, no value and 4 give 6.5. A missing collection counts as 0 hours.
            If _assignedTasks Is Nothing Then Return 0
            Dim total = 0.0
            For Each task In _assignedTasks
                If task.ActualHours.HasValue Then total += task.ActualHours.Value
            Next
            Return total
        End Get
    End Property

    ' Available Departments
    Private _availableDepartments As ObservableCollection(Of String)
    Public Property AvailableDepartments As ObservableCollection(Of String)
        Get
            Return _availableDepartments
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_availableDepartments, value)
        End Set
    End Property

    ' === Commands ===
    Private _saveCommand As RelayCommand
    Public ReadOnly Property SaveCommand As RelayCommand
        Get
            ' Created once, on first access. CanExecute rejects a null, empty or whitespace-only
            ' FirstName, so a first name of "  " disables Save. This is the same rule
            ' ValidateProperty reports for FirstName.
            If _saveCommand Is Nothing Then
                _saveCommand = New RelayCommand(
                    Sub(param) OnSave(),
                    Function(param) Not String.IsNullOrWhiteSpace(FirstName)
                )
            End If
            Return _saveCommand
        End Get
    End Property

    Private _cancelCommand As RelayCommand
    Public ReadOnly Property CancelCommand As RelayCommand
        Get
            If _cancelCommand Is Nothing Then
                ' Cancel only records a False result and closes. None of the edited values reach
                ' the Person.
                _cancelCommand = New RelayCommand(Sub(param) OnCancel(), Nothing)
            End If
            Return _cancelCommand
        End Get
    End Property

    Private _browseAvatarCommand As RelayCommand
    Public ReadOnly Property BrowseAvatarCommand As RelayCommand
        Get
            If _browseAvatarCommand Is Nothing Then
                _browseAvatarCommand = New RelayCommand(Sub(param) OnBrowseAvatar(), Nothing)
            End If
            Return _browseAvatarCommand
        End Get
    End Property

    ' === Constructor ===
    Public Sub New(person As Person, projectService As IProjectService)
        ' The constructor dereferences both arguments, so a null person or a null project service
        ' fails here or in the helpers below.
        _person = person
        _projectService = projectService

        ' Copy values from person
        _firstName = person.FirstName
        _lastName = person.LastName
        _role = person.Role
        _department = person.Department
        _email = person.Email
        _phone = person.Phone
        _hourlyRate = person.HourlyRate
        _dailyRate = person.DailyRate
        _avatarPath = person.AvatarPath
        _isActive = person.IsActive
        _availableFrom = person.AvailableFrom
        _availableTo = person.AvailableTo
        _notes = person.Notes
        ' Tags are joined with a comma and a space, so ["a", "b"] becomes "a, b". Missing tags
        ' become empty text, which OnSave turns back into an empty list.
        _tagsText = If(person.Tags IsNot Nothing, String.Join(", ", person.Tags), String.Empty)

        ' These helpers read _projectService and _person.Id, so they must run after both fields
        ' are assigned above.
        BuildAssignedTasks()
        BuildAvailableDepartments()
    End Sub

    ' === Command Implementations ===
    Private Sub OnSave()
        ' Write all changes back to person
        _person.FirstName = FirstName
        _person.LastName = LastName
        _person.Role = Role
        _person.Department = Department
        _person.Email = Email
        _person.Phone = Phone
        _person.HourlyRate = HourlyRate
        _person.DailyRate = DailyRate
        _person.AvatarPath = AvatarPath
        _person.IsActive = IsActive
        _person.AvailableFrom = AvailableFrom
        _person.AvailableTo = AvailableTo
        _person.Notes = Notes

        ' Parse tags text back to list
        If Not String.IsNullOrWhiteSpace(TagsText) Then
            ' Splits on commas, trims each piece and drops empty pieces. For example, " a, ,b ,"
            ' becomes ["a", "b"]. Because of this, a pasted list with stray commas never produces
            ' blank tags.
            _person.Tags = TagsText.Split(","c).Select(Function(t) t.Trim()).Where(Function(t) Not String.IsNullOrEmpty(t)).ToList()
        Else
            ' Whitespace-only text also lands here and clears the tags, replacing a possible null
            ' list with an empty one.
            _person.Tags = New List(Of String)()
        End If

        ' The result is set before CloseAction runs, so code that reads DialogResult when the
        ' window closes already sees True.
        _dialogResult = True
        ' If no CloseAction was set, the Person has still been updated but the window stays open.
        CloseAction?.Invoke()
    End Sub

    Private Sub OnCancel()
        _dialogResult = False
        CloseAction?.Invoke()
    End Sub

    Private Sub OnBrowseAvatar()
        Dim dialog As New OpenFileDialog() With {
            .Filter = "Image Files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|All Files (*.*)|*.*",
            .Title = "Select Avatar Image"
        }

        ' ShowDialog returns a nullable Boolean. Comparing it to True treats both False and no
        ' result as a cancel, so AvatarPath changes only on a confirmed pick and then holds the
        ' full file path.
        If dialog.ShowDialog() = True Then
            AvatarPath = dialog.FileName
        End If
    End Sub

    ' === Close Action (for code-behind to set) ===
    Public Property CloseAction As Action

    ' === Helper Methods ===
    Private Sub BuildAssignedTasks()
        ' Without a loaded project, the list is set to an empty collection rather than Nothing, so
        ' bindings and LoggedHours still have a list to read.
        If Not _projectService.IsProjectLoaded Then
            _assignedTasks = New ObservableCollection(Of TaskItem)()
            Return
        End If

        ' Query tasks where person's ID is in task.AssigneeIds
        Dim assigned = _projectService.CurrentProject.Tasks.Where(Function(t) t.AssigneeIds IsNot Nothing AndAlso t.AssigneeIds.Contains(_person.Id))
        ' This writes the field directly, so no property-change notification is raised. That is
        ' fine because it runs only from the constructor.
        _assignedTasks = New ObservableCollection(Of TaskItem)(assigned)
    End Sub

    Private Sub BuildAvailableDepartments()
        ' The collection is always created, even with no project loaded, so the department picker
        ' gets an empty list instead of Nothing.
        _availableDepartments = New ObservableCollection(Of String)()
        If _projectService.IsProjectLoaded Then
            ' Departments are copied one by one in their stored order. Later edits to the project
            ' settings are not reflected in this list.
            For Each dept In _projectService.CurrentProject.Settings.Departments
                _availableDepartments.Add(dept)
            Next
        End If
    End Sub

    ' === Validation Override ===
    Protected Overrides Function ValidateProperty(propertyName As String) As String
        ' Only FirstName has a rule. Any other property name returns Nothing, which reports no
        ' error.
        Select Case propertyName
            Case "FirstName"
                If String.IsNullOrWhiteSpace(FirstName) Then Return "First name is required."
        End Select
        Return Nothing
    End Function
End Class
End Namespace
