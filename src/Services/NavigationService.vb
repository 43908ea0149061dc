Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace Services
    ''' <summary>
    ''' Shows one view model at a time. Each navigation asks the factory for a new instance, because
    ''' the view models read the project in their constructors; the screens left behind are kept
    ''' as type and parameter for going back.
    ''' </summary>
    Public Class NavigationService
        Implements INavigationService

        Private ReadOnly _factory As Func(Of Type, ViewModelBase)
        Private ReadOnly _backStack As New Stack(Of (ViewModelType As Type, Parameter As Object))()
        Private _current As ViewModelBase
        Private _currentParameter As Object

        Public Sub New(factory As Func(Of Type, ViewModelBase))
            _factory = factory
        End Sub

        Public ReadOnly Property CurrentViewModel As ViewModelBase Implements INavigationService.CurrentViewModel
            Get
                Return _current
            End Get
        End Property

        Public ReadOnly Property CanGoBack As Boolean Implements INavigationService.CanGoBack
            Get
                Return _backStack.Count > 0
            End Get
        End Property

        Public Event Navigated As EventHandler Implements INavigationService.Navigated

        Public Sub NavigateTo(Of TViewModel As ViewModelBase)() Implements INavigationService.NavigateTo
            NavigateTo(Of TViewModel)(Nothing)
        End Sub

        Public Sub NavigateTo(Of TViewModel As ViewModelBase)(parameter As Object) Implements INavigationService.NavigateTo
            If _current IsNot Nothing Then _backStack.Push((_current.GetType(), _currentParameter))
            Show(GetType(TViewModel), parameter)
        End Sub

        Public Sub GoBack() Implements INavigationService.GoBack
            If _backStack.Count = 0 Then Return
            Dim previous = _backStack.Pop()
            Show(previous.ViewModelType, previous.Parameter)
        End Sub

        ''' <summary>A new instance of the current screen with the same parameter; nothing is kept for going back.</summary>
        Public Sub RefreshCurrent() Implements INavigationService.RefreshCurrent
            If _current Is Nothing Then Return
            Show(_current.GetType(), _currentParameter)
        End Sub

        Private Sub Show(viewModelType As Type, parameter As Object)
            Dim viewModel = _factory(viewModelType)
            viewModel?.OnNavigatedTo(parameter)
            _current = viewModel
            _currentParameter = parameter
            RaiseEvent Navigated(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
