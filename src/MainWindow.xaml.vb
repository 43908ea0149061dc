' Hosts the single application window and acts as its composition root. The constructor builds
' each service once, sets a ShellViewModel as DataContext, and gives the navigation service
' CreateViewModel as its factory, so every page view model receives the same shared instances.
' Saved window bounds are restored at startup and written back on close, but only after the user
' confirms what happens to the open project. Size changes are passed to the shell so it can adapt
' the sidebar, and the license service runs its startup check on Loaded and is disposed on Closed.
Imports System.Windows
Imports System.Windows.Input
Imports Phantom_Planner.Services
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels
Imports Phantom_Planner.ViewModels.Base
Imports Phantom_Planner.Views

Public Class MainWindow
    ' Manual DI - create services once, share everywhere
    Private ReadOnly _settingsService As ISettingsService
    Private ReadOnly _fileService As IFileService
    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _navigationService As INavigationService
    Private ReadOnly _dialogService As IDialogService
    Private ReadOnly _reportService As IReportService

    ''' <summary>
    ''' Held as the concrete class rather than an interface; it is created in the constructor,
    ''' checked on Loaded and disposed on Closed.
    ''' </summary>
    Private ReadOnly _licenseService As LicenseService
    Public Sub New()
        InitializeComponent()

        ' Create services - order matters for dependencies
        _settingsService = New SettingsService()
        ' Settings are loaded before anything reads them, because the window bounds applied
        ' further down come from this call.
        _settingsService.LoadSettings()
        _fileService = New FileService()
        _projectService = New ProjectService(_fileService)
        ' The lambda defers to CreateViewModel, which reads DataContext and the other fields, so
        ' it is only invoked later, when NavigateTo runs.
        _navigationService = New NavigationService(Function(vmType) CreateViewModel(vmType))
        _dialogService = New DialogService(_projectService)
        _reportService = New ReportService()

        _licenseService = New LicenseService(116, "phantom-planner", "Phantom Planner", "Budget, People, Assets and Notes")

        ' Create ShellViewModel (singleton - one for the whole app)
        Dim shellViewModel = New ShellViewModel(_projectService, _navigationService, _dialogService, _settingsService, _licenseService)
        ' DataContext must be assigned before the first NavigateTo, because CreateViewModel
        ' answers a request for ShellViewModel by returning whatever DataContext holds.
        DataContext = shellViewModel

        ' Navigate to start screen
        _navigationService.NavigateTo(Of StartScreenViewModel)()

        ' Restore saved window size and position
        Width = _settingsService.WindowWidth
        Height = _settingsService.WindowHeight
        Left = _settingsService.WindowLeft
        Top = _settingsService.WindowTop
        If _settingsService.IsWindowMaximized Then WindowState = WindowState.Maximized

        ' If user manually resizes below the breakpoint, reflect it immediately
        AddHandler SizeChanged, AddressOf OnWindowSizeChanged

        ' Gives the shell an initial width straight away, using the restored Width value rather
        ' than any maximized size.
        shellViewModel.UpdateSidebarForWidth(Width)
    End Sub

    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' The null-conditional call means a missing service does not throw during shutdown.
        _licenseService?.Dispose()
    End Sub

    ''' <summary>Updates the sidebar mode when the window is resized.</summary>
    Private Sub OnWindowSizeChanged(sender As Object, e As SizeChangedEventArgs)
        Dim vm = TryCast(DataContext, ShellViewModel)
        ' TryCast with ?. turns this into a no-op if DataContext holds something other than a
        ' ShellViewModel.
        vm?.UpdateSidebarForWidth(e.NewSize.Width)
    End Sub

    ''' <summary>
    ''' Factory method for creating ViewModels with their dependencies.
    ''' Called by NavigationService when navigating to a new view.
    ''' </summary>
    Private Function CreateViewModel(vmType As Type) As ViewModelBase
        If vmType Is GetType(ShellViewModel) Then
            ' Returns the existing shell instance instead of building a second one.
            Return CType(DataContext, ViewModelBase)
        ElseIf vmType Is GetType(StartScreenViewModel) Then
            Return New StartScreenViewModel(_projectService, _dialogService, _settingsService, _navigationService)
        ElseIf vmType Is GetType(TaskListViewModel) Then
            Return New TaskListViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(KanbanBoardViewModel) Then
            Return New KanbanBoardViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(GanttChartViewModel) Then
            Return New GanttChartViewModel(_projectService)
        ElseIf vmType Is GetType(PeopleListViewModel) Then
            Return New PeopleListViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(NotesViewModel) Then
            Return New NotesViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(AssetListViewModel) Then
            Return New AssetListViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(BudgetOverviewViewModel) Then
            Return New BudgetOverviewViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(TimelineViewModel) Then
            Return New TimelineViewModel(_projectService, _dialogService)
        ElseIf vmType Is GetType(DashboardViewModel) Then
            Return New DashboardViewModel(_projectService, _navigationService, _dialogService, _reportService)
        ElseIf vmType Is GetType(ProjectSettingsViewModel) Then
            Return New ProjectSettingsViewModel(_projectService, _dialogService)
        End If

        ' Any type not listed above yields Nothing, so a new view model type has to be added to
        ' this chain before it can be navigated to.
        Return Nothing
    End Function

    ' Title bar dragging
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' A double-click toggles maximize; a single press hands the drag to DragMove so the window
        ' follows the mouse.
        If e.ClickCount = 2 Then
            ToggleMaximize()
        Else
            DragMove()
        End If
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub MaximizeButton_Click(sender As Object, e As RoutedEventArgs)
        ToggleMaximize()
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If _projectService IsNot Nothing Then
            ' If the user declines to replace the open project, closing is cancelled and neither
            ' auto-save nor window state is touched.
            If Not ProjectWorkflow.ConfirmReplacement(_projectService, _dialogService, _settingsService) Then
                e.Cancel = True
                Return
            End If
            ' Auto-save is only stopped once the project question has been settled and the window
            ' is definitely closing.
            _fileService.StopAutoSave()
            SaveWindowState()
        End If
    End Sub

    Private Sub ToggleMaximize()
        If WindowState = WindowState.Maximized Then
            WindowState = WindowState.Normal
        Else
            WindowState = WindowState.Maximized
        End If
    End Sub

    Private Sub SaveWindowState()
        _settingsService.IsWindowMaximized = (WindowState = WindowState.Maximized)
        ' When maximized or minimized, Left, Top, Width and Height may not describe the
        ' normal-size window, so RestoreBounds supplies the rectangle to reopen with.
        Dim bounds As Rect = If(WindowState = WindowState.Normal,
                                New Rect(Left, Top, Width, Height),
                                RestoreBounds)
        _settingsService.WindowWidth = bounds.Width
        _settingsService.WindowHeight = bounds.Height
        _settingsService.WindowLeft = bounds.Left
        _settingsService.WindowTop = bounds.Top
        ' The maximized flag and all four bounds are persisted together by this single call.
        _settingsService.SaveSettings()
    End Sub


    ''' <summary>
    ''' As an Async Sub event handler, it returns at the Await, so the window finishes loading
    ''' without waiting for the check to complete.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Await _licenseService.StartupCheckAsync()

    End Sub
End Class
