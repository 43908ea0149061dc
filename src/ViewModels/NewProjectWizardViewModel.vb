' Runs a four-step wizard for a new project: pick a template, enter details, edit phases, then
' edit budget categories. CurrentStep drives every step flag and navigation property, and the Next
' and Back commands move it between 1 and 4. Picking a template, or leaving step 1, refills the
' phase and budget collections from TemplateService, so any edits made to them are replaced.
' Create works only on step 4 with valid details and named items. It then sets DialogResult and
' raises RequestClose, and BuildProject turns the wizard state into a Project.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class NewProjectWizardViewModel
    Inherits ViewModelBase

#Region "Fields"

    ''' <summary>
    ''' The single source of default phases, budget categories and departments for whichever
    ''' template is selected.
    ''' </summary>
    Private ReadOnly _templateService As New TemplateService()

#End Region

#Region "Properties"

    '--- Navigation
    Private _currentStep As Integer = 1

    ''' <summary>
    ''' The step flags, CanGoBack, CanGoNext and IsLastStep all read _currentStep directly. Each
    ''' change must therefore raise notifications for all of them, or bound views and command states
    ''' would keep showing the previous step.
    ''' </summary>
    Public Property CurrentStep As Integer
        Get
            Return _currentStep
        End Get
        Set(value As Integer)
            If SetProperty(_currentStep, value) Then
                OnPropertyChanged(NameOf(IsStep1))
                OnPropertyChanged(NameOf(IsStep2))
                OnPropertyChanged(NameOf(IsStep3))
                OnPropertyChanged(NameOf(IsStep4))
                OnPropertyChanged(NameOf(CanGoBack))
                OnPropertyChanged(NameOf(CanGoNext))
                OnPropertyChanged(NameOf(IsLastStep))
            End If
        End Set
    End Property

    Public ReadOnly Property IsStep1 As Boolean
        Get
            Return _currentStep = 1
        End Get
    End Property

    Public ReadOnly Property IsStep2 As Boolean
        Get
            Return _currentStep = 2
        End Get
    End Property

    Public ReadOnly Property IsStep3 As Boolean
        Get
            Return _currentStep = 3
        End Get
    End Property

    Public ReadOnly Property IsStep4 As Boolean
        Get
            Return _currentStep = 4
        End Get
    End Property

    Public ReadOnly Property CanGoBack As Boolean
        Get
            Return _currentStep > 1
        End Get
    End Property

    ''' <summary>
    ''' Returns False on step 4 and beyond. On step 2 the details must pass ValidDetails. Steps 1
    ''' and 3 always allow moving on.
    ''' </summary>
    Public ReadOnly Property CanGoNext As Boolean
        Get
            If _currentStep >= 4 Then Return False
            If _currentStep = 2 Then Return ValidDetails()
            Return True
        End Get
    End Property

    Public ReadOnly Property IsLastStep As Boolean
        Get
            Return _currentStep = 4
        End Get
    End Property

    '--- Step 1: Template
    Private _selectedTemplate As ProjectTemplate = ProjectTemplate.GeneralCreative

    ''' <summary>
    ''' A real change replaces both phases and budget categories with the new template's defaults.
    ''' Setting the same template again does nothing, because SetProperty returns False.
    ''' </summary>
    Public Property SelectedTemplate As ProjectTemplate
        Get
            Return _selectedTemplate
        End Get
        Set(value As ProjectTemplate)
            If SetProperty(_selectedTemplate, value) Then
                LoadTemplateDefaults()
            End If
        End Set
    End Property

    '--- Step 2: Details
    Private _projectName As String = String.Empty

    Public Property ProjectName As String
        Get
            Return _projectName
        End Get
        Set(value As String)
            SetProperty(_projectName, value)
        End Set
    End Property

    Private _description As String = String.Empty

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            SetProperty(_description, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to today, so ValidDetails' MinValue check passes unless a binding clears the date.
    ''' </summary>
    Private _startDate As Date = Date.Today

    Public Property StartDate As Date
        Get
            Return _startDate
        End Get
        Set(value As Date)
            SetProperty(_startDate, value)
        End Set
    End Property

    ''' <summary>
    ''' AddMonths clamps to the end of the month. Starting on Aug 31 gives Feb 28, or Feb 29 in a
    ''' leap year.
    ''' </summary>
    Private _endDate As Date = Date.Today.AddMonths(6)

    Public Property EndDate As Date
        Get
            Return _endDate
        End Get
        Set(value As Date)
            SetProperty(_endDate, value)
        End Set
    End Property

    '--- Step 3: Phases
    Private _phases As New ObservableCollection(Of Phase)()

    ''' <summary>
    ''' LoadTemplateDefaults and the add and remove handlers change the backing field's collection
    ''' in place. A collection assigned here becomes the one they change.
    ''' </summary>
    Public Property Phases As ObservableCollection(Of Phase)
        Get
            Return _phases
        End Get
        Set(value As ObservableCollection(Of Phase))
            SetProperty(_phases, value)
        End Set
    End Property

    '--- Step 4: Budget
    Private _budgetCategories As New ObservableCollection(Of BudgetCategory)()

    Public Property BudgetCategories As ObservableCollection(Of BudgetCategory)
        Get
            Return _budgetCategories
        End Get
        Set(value As ObservableCollection(Of BudgetCategory))
            SetProperty(_budgetCategories, value)
        End Set
    End Property

    '--- Dialog result
    Public Property DialogResult As Boolean

#End Region

#Region "Commands"

    Private _nextCommand As RelayCommand

    ''' <summary>
    ''' Built on first use. Its can-execute reads CanGoNext, so the button enables or disables with
    ''' the current step and, on step 2, with the details.
    ''' </summary>
    Public ReadOnly Property NextCommand As RelayCommand
        Get
            If _nextCommand Is Nothing Then
                _nextCommand = New RelayCommand(Sub(param) OnNext(), Function(param) CanGoNext)
            End If
            Return _nextCommand
        End Get
    End Property

    Private _backCommand As RelayCommand

    Public ReadOnly Property BackCommand As RelayCommand
        Get
            If _backCommand Is Nothing Then
                _backCommand = New RelayCommand(Sub(param) OnBack(), Function(param) CanGoBack)
            End If
            Return _backCommand
        End Get
    End Property

    Private _createCommand As RelayCommand

    ''' <summary>
    ''' Enabled only when CanCreate holds, which includes being on step 4.
    ''' </summary>
    Public ReadOnly Property CreateCommand As RelayCommand
        Get
            If _createCommand Is Nothing Then
                _createCommand = New RelayCommand(Sub(param) OnCreate(), Function(param) CanCreate())
            End If
            Return _createCommand
        End Get
    End Property

    Private _cancelCommand As RelayCommand

    Public ReadOnly Property CancelCommand As RelayCommand
        Get
            If _cancelCommand Is Nothing Then
                _cancelCommand = New RelayCommand(Sub(param) OnCancel())
            End If
            Return _cancelCommand
        End Get
    End Property

    Private _addPhaseCommand As RelayCommand

    Public ReadOnly Property AddPhaseCommand As RelayCommand
        Get
            If _addPhaseCommand Is Nothing Then
                _addPhaseCommand = New RelayCommand(Sub(param) OnAddPhase())
            End If
            Return _addPhaseCommand
        End Get
    End Property

    Private _removePhaseCommand As RelayCommand

    Public ReadOnly Property RemovePhaseCommand As RelayCommand
        Get
            If _removePhaseCommand Is Nothing Then
                ' The command parameter is the Phase to remove. A null parameter disables the
                ' command.
                _removePhaseCommand = New RelayCommand(Sub(param) OnRemovePhase(param), Function(param) param IsNot Nothing)
            End If
            Return _removePhaseCommand
        End Get
    End Property

    Private _addCategoryCommand As RelayCommand

    Public ReadOnly Property AddCategoryCommand As RelayCommand
        Get
            If _addCategoryCommand Is Nothing Then
                _addCategoryCommand = New RelayCommand(Sub(param) OnAddCategory())
            End If
            Return _addCategoryCommand
        End Get
    End Property

    Private _removeCategoryCommand As RelayCommand

    Public ReadOnly Property RemoveCategoryCommand As RelayCommand
        Get
            If _removeCategoryCommand Is Nothing Then
                ' The command parameter is the BudgetCategory to remove. A null parameter disables
                ' the command.
                _removeCategoryCommand = New RelayCommand(Sub(param) OnRemoveCategory(param), Function(param) param IsNot Nothing)
            End If
            Return _removeCategoryCommand
        End Get
    End Property

#End Region

#Region "Events"

    Public Event RequestClose As EventHandler

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Does not validate anything itself; it relies on CanCreate having gated the Create command.
    ''' Phases and budget categories come from the wizard's collections in their current order.
    ''' Departments are fetched fresh from the template on every call, because the wizard never lets
    ''' the user edit them.
    ''' </summary>
    Public Function BuildProject() As Project
        Dim project As New Project() With {
            .Name = _projectName,
            .Description = _description,
            .Template = _selectedTemplate,
            .StartDate = _startDate,
            .EndDate = _endDate
        }

        '--- Add selected phases
        For Each phase As Phase In _phases
            project.Phases.Add(phase)
        Next

        '--- Seed default departments based on template
        Dim departments As List(Of String) = _templateService.GetDefaultDepartments(_selectedTemplate)

        For Each department As String In departments
            project.Settings.Departments.Add(department)
        Next

        '--- Add budget categories
        For Each category As BudgetCategory In _budgetCategories
            project.BudgetCategories.Add(category)
        Next

        Return project
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Rechecks CanGoNext because the method can run without the command's can-execute check.
    ''' Leaving step 1 always reloads the template defaults, even when the template is unchanged.
    ''' Going back from step 3 to step 1 and pressing Next again therefore discards edited phases
    ''' and categories. Math.Min keeps the step at 4 or below.
    ''' </summary>
    Private Sub OnNext()
        If Not CanGoNext Then Return
        If _currentStep = 1 Then LoadTemplateDefaults()
        CurrentStep = Math.Min(_currentStep + 1, 4)
    End Sub

    Private Sub OnBack()
        CurrentStep = Math.Max(_currentStep - 1, 1)
    End Sub

    ''' <summary>
    ''' DialogResult is set before RequestClose is raised, so whatever handles the event can already
    ''' read the outcome.
    ''' </summary>
    Private Sub OnCreate()
        If Not CanCreate() Then Return
        DialogResult = True
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Closes through the same event as Create, with DialogResult False so a handler can tell the
    ''' two apart.
    ''' </summary>
    Private Sub OnCancel()
        DialogResult = False
        RaiseEvent RequestClose(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Blank or whitespace names block creation, as does a negative PlannedAmount: a category at -1
    ''' fails, one at 0 passes. Empty phase or category collections pass, since All over nothing is
    ''' True.
    ''' </summary>
    Private Function CanCreate() As Boolean
        Return _currentStep = 4 AndAlso ValidDetails() AndAlso
               _phases.All(Function(p) Not String.IsNullOrWhiteSpace(p.Name)) AndAlso
               _budgetCategories.All(Function(c) Not String.IsNullOrWhiteSpace(c.Name) AndAlso c.PlannedAmount >= 0)
    End Function

    ''' <summary>
    ''' The end date may equal the start date. A start of Jan 5 with an end of Jan 5 is valid, while
    ''' an end of Jan 4 is not.
    ''' </summary>
    Private Function ValidDetails() As Boolean
        Return Not String.IsNullOrWhiteSpace(_projectName) AndAlso
               _startDate <> Date.MinValue AndAlso
               _endDate >= _startDate
    End Function

    ''' <summary>
    ''' Clears before loading, so the collections end up holding only the template's defaults, with
    ''' no leftovers from an earlier template.
    ''' </summary>
    Private Sub LoadTemplateDefaults()
        '--- Load default phases for selected template
        _phases.Clear()
        Dim defaultPhases As List(Of Phase) = _templateService.GetDefaultPhases(_selectedTemplate)

        For Each phase As Phase In defaultPhases
            _phases.Add(phase)
        Next

        '--- Load default budget categories based on template
        _budgetCategories.Clear()
        Dim defaultCategories As List(Of BudgetCategory) = _templateService.GetDefaultBudgetCategories(_selectedTemplate)

        For Each category As BudgetCategory In defaultCategories
            _budgetCategories.Add(category)
        Next
    End Sub

    Private Sub OnAddPhase()
        ' SortOrder is the count before adding, so with three phases the new one gets 3. Each new
        ' phase gets the same fixed colour string.
        _phases.Add(New Phase() With {.Name = "New Phase", .SortOrder = _phases.Count, .Color = "#CBA6F7"})
    End Sub

    Private Sub OnRemovePhase(param As Object)
        Dim phase As Phase = TryCast(param, Phase)
        If phase IsNot Nothing Then _phases.Remove(phase)
    End Sub

    Private Sub OnAddCategory()
        ' Same numbering rule as phases: with two categories the new one gets SortOrder 2.
        _budgetCategories.Add(New BudgetCategory() With {.Name = "New Category", .SortOrder = _budgetCategories.Count})
    End Sub

    Private Sub OnRemoveCategory(param As Object)
        Dim category As BudgetCategory = TryCast(param, BudgetCategory)
        If category IsNot Nothing Then _budgetCategories.Remove(category)
    End Sub

    ''' <summary>
    ''' Returns an error message, or Nothing when the property is valid. The start-date and end-date
    ''' cases test the same condition, but each message is worded from its own field's point of
    ''' view. Properties not listed are never reported as invalid.
    ''' </summary>
    Protected Overrides Function ValidateProperty(propertyName As String) As String
        Select Case propertyName
            Case NameOf(ProjectName)
                If String.IsNullOrWhiteSpace(ProjectName) Then Return "Project name is required."
            Case NameOf(EndDate)
                If EndDate < StartDate Then Return "End date must be on or after start date."
            Case NameOf(StartDate)
                If EndDate < StartDate Then Return "Start date must be on or before end date."
        End Select
        Return Nothing
    End Function

#End Region

End Class
End Namespace
