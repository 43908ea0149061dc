Imports Phantom_Planner.ViewModels.Base

Namespace Services.Interfaces
''' <summary>
''' Navigation is requested by view model type, which must derive from ViewModelBase. Check
''' CanGoBack before calling GoBack.
''' </summary>
Public Interface INavigationService

    ''' <summary>Navigates to the specified ViewModel type.</summary>
    Sub NavigateTo(Of TViewModel As ViewModelBase)()

    ''' <summary>Navigates to the specified ViewModel type with a parameter.</summary>
    Sub NavigateTo(Of TViewModel As ViewModelBase)(parameter As Object)

    ''' <summary>Navigates back to the previous ViewModel if possible.</summary>
    Sub GoBack()

    ''' <summary>Refreshes the current view by re-navigating to the current ViewModel.</summary>
    Sub RefreshCurrent()

    ''' <summary>Gets whether back navigation is possible.</summary>
    ReadOnly Property CanGoBack As Boolean

    ''' <summary>Gets the current ViewModel.</summary>
    ReadOnly Property CurrentViewModel As ViewModelBase

    ''' <summary>Fired when navigation occurs.</summary>
    Event Navigated As EventHandler

End Interface
End Namespace
