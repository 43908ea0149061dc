' Shows the current project's notes, filtered by search text and ordered with pinned notes first,
' then the most recently modified. It lets the user add, delete, pin and save notes. Every change
' edits CurrentProject.Notes, marks the project dirty through IProjectService, and calls
' ApplyFilters. ApplyFilters rebuilds FilteredNotes as a new collection instead of editing the old
' one. Navigating here with a Guid selects the note with that Id.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class NotesViewModel
    Inherits ViewModelBase

#Region "Fields"

    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _dialogService As IDialogService

#End Region

#Region "Constructor"

    ''' <summary>
    ''' ApplyFilters runs right away, so the list starts empty when no project is loaded.
    ''' </summary>
    Public Sub New(projectService As IProjectService,
                   dialogService As IDialogService)
        _projectService = projectService
        _dialogService = dialogService
        _filteredNotes = New ObservableCollection(Of Models.Note)()
        ApplyFilters()
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' A Guid with no matching note sets the selection to Nothing. Any other parameter type leaves
    ''' the selection unchanged.
    ''' </summary>
    Public Overrides Sub OnNavigatedTo(parameter As Object)
        If TypeOf parameter Is Guid Then
            SelectedNote = _projectService.CurrentProject.Notes _
                .FirstOrDefault(Function(n) n.Id = CType(parameter, Guid))
        End If
    End Sub

#End Region

#Region "Properties"

    Private _filteredNotes As ObservableCollection(Of Models.Note)

    Public Property FilteredNotes As ObservableCollection(Of Models.Note)
        Get
            Return _filteredNotes
        End Get
        Set(value As ObservableCollection(Of Models.Note))
            SetProperty(_filteredNotes, value)
        End Set
    End Property

    Private _selectedNote As Models.Note

    ''' <summary>
    ''' HasSelectedNote is notified even when the value is unchanged, which does no harm because it
    ''' is derived.
    ''' </summary>
    Public Property SelectedNote As Models.Note
        Get
            Return _selectedNote
        End Get
        Set(value As Models.Note)
            SetProperty(_selectedNote, value)
            OnPropertyChanged(NameOf(HasSelectedNote))
        End Set
    End Property

    ''' <summary>Whether a note is currently selected.</summary>
    Public ReadOnly Property HasSelectedNote As Boolean
        Get
            Return _selectedNote IsNot Nothing
        End Get
    End Property

    Private _searchText As String = String.Empty

    ''' <summary>
    ''' The list is rebuilt only when the text actually changes.
    ''' </summary>
    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value) Then
                ApplyFilters()
            End If
        End Set
    End Property

#End Region

#Region "Commands"

    Private _addNoteCommand As RelayCommand

    Public ReadOnly Property AddNoteCommand As RelayCommand
        Get
            If _addNoteCommand Is Nothing Then
                _addNoteCommand = New RelayCommand(
                    Sub(param) OnAddNote())
            End If
            Return _addNoteCommand
        End Get
    End Property

    Private _deleteNoteCommand As RelayCommand

    Public ReadOnly Property DeleteNoteCommand As RelayCommand
        Get
            If _deleteNoteCommand Is Nothing Then
                ' Delete, pin and save are all disabled while no note is selected.
                _deleteNoteCommand = New RelayCommand(
                    Sub(param) OnDeleteNote(),
                    Function(param) _selectedNote IsNot Nothing)
            End If
            Return _deleteNoteCommand
        End Get
    End Property

    Private _pinNoteCommand As RelayCommand

    Public ReadOnly Property PinNoteCommand As RelayCommand
        Get
            If _pinNoteCommand Is Nothing Then
                _pinNoteCommand = New RelayCommand(
                    Sub(param) OnPinNote(),
                    Function(param) _selectedNote IsNot Nothing)
            End If
            Return _pinNoteCommand
        End Get
    End Property

    Private _saveNoteCommand As RelayCommand

    Public ReadOnly Property SaveNoteCommand As RelayCommand
        Get
            If _saveNoteCommand Is Nothing Then
                _saveNoteCommand = New RelayCommand(
                    Sub(param) OnSaveNote(),
                    Function(param) _selectedNote IsNot Nothing)
            End If
            Return _saveNoteCommand
        End Get
    End Property

#End Region

#Region "Command Handlers"

    ''' <summary>
    ''' Does nothing without a loaded project. The list is rebuilt before the new note is selected,
    ''' so it is already in FilteredNotes. If the current search does not match "New Note", the note
    ''' is still selected but does not appear in the list.
    ''' </summary>
    Private Sub OnAddNote()
        If Not _projectService.IsProjectLoaded Then Return

        Dim note As New Models.Note() With {
            .Title = "New Note",
            .Content = String.Empty,
            .CreatedDate = Date.Today,
            .ModifiedDate = Date.Today
        }
        _projectService.CurrentProject.Notes.Add(note)
        _projectService.MarkDirty()
        ApplyFilters()
        SelectedNote = note

    End Sub

    ''' <summary>
    ''' An empty title is shown as "this note", and any other title is shown in quotes. Declining
    ''' the confirmation leaves the note, the selection and the dirty state untouched.
    ''' </summary>
    Private Sub OnDeleteNote()
        If _selectedNote Is Nothing OrElse Not _projectService.IsProjectLoaded Then Return

        Dim label As String = If(String.IsNullOrEmpty(_selectedNote.Title),
                                 "this note", $"""{_selectedNote.Title}""")
        If Not _dialogService.ShowConfirmation("Delete Note",
                                                $"Are you sure you want to delete {label}?") Then Return

        _projectService.CurrentProject.Notes.Remove(_selectedNote)
        _projectService.MarkDirty()
        SelectedNote = Nothing
        ApplyFilters()

    End Sub

    ''' <summary>
    ''' Toggling the pin also stamps ModifiedDate, and the rebuild then moves the note within the
    ''' sorted list.
    ''' </summary>
    Private Sub OnPinNote()
        If _selectedNote Is Nothing Then Return

        _selectedNote.IsPinned = Not _selectedNote.IsPinned
        _selectedNote.ModifiedDate = Date.Today
        _projectService.MarkDirty()
        ApplyFilters()

    End Sub

    ''' <summary>
    ''' Persists nothing itself: it only stamps ModifiedDate and marks the project dirty.
    ''' </summary>
    Private Sub OnSaveNote()
        If _selectedNote Is Nothing Then Return

        _selectedNote.ModifiedDate = Date.Today
        _projectService.MarkDirty()

    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The search is case-insensitive because it lower-cases the title, the content and the query.
    ''' For example, "Plan" matches the title "Budget planning". Sorting descending on IsPinned puts
    ''' True first. ModifiedDate holds only the day, so notes changed on the same day tie, and the
    ''' stable sort keeps them in the project's order.
    ''' </summary>
    Private Sub ApplyFilters()
        If Not _projectService.IsProjectLoaded Then
            FilteredNotes = New ObservableCollection(Of Models.Note)()
            Return
        End If

        Dim notes = _projectService.CurrentProject.Notes.AsEnumerable()

        ' Filter by search text
        If Not String.IsNullOrWhiteSpace(SearchText) Then
            Dim searchLower = SearchText.ToLower()
            notes = notes.Where(Function(n) n.Title.ToLower().Contains(searchLower) OrElse
                                             n.Content.ToLower().Contains(searchLower))
        End If

        ' Pinned notes first, then by modified date descending
        Dim filtered = notes _
            .OrderByDescending(Function(n) n.IsPinned) _
            .ThenByDescending(Function(n) n.ModifiedDate) _
            .ToList()

        FilteredNotes = New ObservableCollection(Of Models.Note)(filtered)
    End Sub

#End Region

End Class
End Namespace
