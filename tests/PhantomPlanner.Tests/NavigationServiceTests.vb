Imports Phantom_Planner.Models
Imports Phantom_Planner.Services
Imports Phantom_Planner.ViewModels
Imports Phantom_Planner.ViewModels.Base
Imports Xunit

Public Class NavigationServiceTests

    ''' <summary>
    ''' xUnit makes a new instance of this class for every test, so each test starts with a fresh
    ''' project, task and navigation history.
    ''' </summary>
    Private ReadOnly _project As New Project()
    Private ReadOnly _task As New TaskItem With {.Title = "Paint the comet"}
    Private ReadOnly _navigation As NavigationService

    Public Sub New()
        _project.Tasks.Add(_task)
        ' The double holds only this project, so the view models can resolve the task from its Id.
        Dim projects As New ProjectServiceDouble(_project)
        ' The same constructors as MainWindow.CreateViewModel.
        _navigation = New NavigationService(
            Function(vmType) As ViewModelBase
                If vmType Is GetType(TaskListViewModel) Then Return New TaskListViewModel(projects, Nothing)
                If vmType Is GetType(GanttChartViewModel) Then Return New GanttChartViewModel(projects)
                Return Nothing
            End Function)
    End Sub

    <Fact>
    Public Sub NavigatingRaisesNavigatedWithTheNewViewModelAndItsParameter()
        ' A new service has no history, so going back is unavailable before the first navigation.
        Assert.False(_navigation.CanGoBack)
        Dim current As ViewModelBase = Nothing
        ' The handler reads CurrentViewModel while Navigated is firing, which proves it is already
        ' set when the event is raised.
        AddHandler _navigation.Navigated, Sub(s, e) current = _navigation.CurrentViewModel

        ' The task Id is the navigation parameter, and the list is expected to select the task
        ' with that Id.
        _navigation.NavigateTo(Of TaskListViewModel)(_task.Id)

        Dim tasks = Assert.IsType(Of TaskListViewModel)(current)
        Assert.Same(_task, tasks.SelectedTask)
    End Sub

    <Fact>
    Public Sub RefreshMakesANewInstanceAndGoBackReturnsToThePreviousType()
        _navigation.NavigateTo(Of TaskListViewModel)(_task.Id)
        _navigation.NavigateTo(Of GanttChartViewModel)()
        Dim gantt = _navigation.CurrentViewModel

        ' Refresh calls the factory again, so the type stays the same but the instance must be a
        ' different one.
        _navigation.RefreshCurrent()
        Assert.IsType(Of GanttChartViewModel)(_navigation.CurrentViewModel)
        Assert.NotSame(gantt, _navigation.CurrentViewModel)

        ' Refresh adds no history entry, so one step back leads to the task list with the task
        ' still selected, and after that the history is empty.
        Assert.True(_navigation.CanGoBack)
        _navigation.GoBack()
        Dim tasks = Assert.IsType(Of TaskListViewModel)(_navigation.CurrentViewModel)
        Assert.Same(_task, tasks.SelectedTask)
        Assert.False(_navigation.CanGoBack)
    End Sub
End Class
