' Backs a people list for the currently loaded project. It reads the project's people through the
' project service, narrows them by search text, department and active state, and wraps each match
' in a PersonListItem that carries a count of unfinished assigned tasks and their summed estimated
' hours. The add, edit, delete and CSV import paths collect input through the dialog service,
' change the project's People collection, call MarkDirty, and then rebuild the list through
' RefreshPeople and ApplyFilters. Filter setters re-run ApplyFilters only when SetProperty reports
' a change. While no project is loaded, the list stays empty and the mutating commands return
' early.
Imports System.Collections.ObjectModel
Imports Phantom_Planner.Models
Imports Phantom_Planner.Services.Interfaces
Imports Phantom_Planner.ViewModels.Base

Namespace ViewModels
Public Class PeopleListViewModel
    Inherits ViewModelBase

    Private ReadOnly _projectService As IProjectService
    Private ReadOnly _dialogService As IDialogService

    ''' <summary>
    ''' Never edited in place: ApplyFilters builds a fresh collection each time and assigns it
    ''' through the FilteredPeople setter, so bindings see one replacement.
    ''' </summary>
    Private _filteredPeople As New ObservableCollection(Of PersonListItem)
    Private _selectedPerson As PersonListItem
    Private _searchText As String = String.Empty
    ''' <summary>
    ''' Nothing or an empty string means no department filter, which is the same test ApplyFilters
    ''' uses.
    ''' </summary>
    Private _filterDepartment As String = Nothing
    ''' <summary>
    ''' Three states: Nothing shows both active and inactive people, True shows only active people,
    ''' and False shows only inactive people.
    ''' </summary>
    Private _filterActive As Boolean? = Nothing
    Private _availableDepartments As New ObservableCollection(Of String)
    Private _groupByDepartment As Boolean

    Public Sub New(projectService As IProjectService, dialogService As IDialogService)
        _projectService = projectService
        _dialogService = dialogService
        ' Builds the list straight away, so both services must already be usable here; with no
        ' project loaded the list comes out empty and AvailableDepartments keeps its empty initial
        ' collection.
        RefreshPeople()
    End Sub

#Region "Properties"
    Public Property FilteredPeople As ObservableCollection(Of PersonListItem)
        Get
            Return _filteredPeople
        End Get
        Set(value As ObservableCollection(Of PersonListItem))
            SetProperty(_filteredPeople, value, NameOf(FilteredPeople))
        End Set
    End Property

    Public Property SelectedPerson As PersonListItem
        Get
            Return _selectedPerson
        End Get
        Set(value As PersonListItem)
            SetProperty(_selectedPerson, value, NameOf(SelectedPerson))
        End Set
    End Property

    Public Property SearchText As String
        Get
            Return _searchText
        End Get
        Set(value As String)
            If SetProperty(_searchText, value, NameOf(SearchText)) Then ApplyFilters()
        End Set
    End Property

    Public Property FilterDepartment As String
        Get
            Return _filterDepartment
        End Get
        Set(value As String)
            If SetProperty(_filterDepartment, value, NameOf(FilterDepartment)) Then ApplyFilters()
        End Set
    End Property

    Public Property FilterActive As Boolean?
        Get
            Return _filterActive
        End Get
        Set(value As Boolean?)
            If SetProperty(_filterActive, value, NameOf(FilterActive)) Then ApplyFilters()
        End Set
    End Property

    Public Property AvailableDepartments As ObservableCollection(Of String)
        Get
            Return _availableDepartments
        End Get
        Set(value As ObservableCollection(Of String))
            SetProperty(_availableDepartments, value, NameOf(AvailableDepartments))
        End Set
    End Property

    Public Property GroupByDepartment As Boolean
        Get
            Return _groupByDepartment
        End Get
        Set(value As Boolean)
            If SetProperty(_groupByDepartment, value, NameOf(GroupByDepartment)) Then ApplyFilters()
        End Set
    End Property
#End Region

#Region "Commands"
    ''' <summary>
    ''' Every read of these command properties builds a new RelayCommand, so no command instance is
    ''' cached or shared.
    ''' </summary>
    Public ReadOnly Property AddPersonCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnAddPerson())
        End Get
    End Property

    Public ReadOnly Property EditPersonCommand As RelayCommand
        Get
            Return New RelayCommand(
                Sub(param)
                    ' A binding can pass either a Person or a PersonListItem; any other parameter
                    ' resolves to Nothing and the command does nothing.
                    Dim target As Person = GetPersonFromParam(param)
                    If target IsNot Nothing Then OnEditPerson(target)
                End Sub)
        End Get
    End Property

    Public ReadOnly Property DeletePersonCommand As RelayCommand
        Get
            Return New RelayCommand(
                Sub(param)
                    Dim target As Person = GetPersonFromParam(param)
                    If target IsNot Nothing Then OnDeletePerson(target)
                End Sub)
        End Get
    End Property

    Public ReadOnly Property ClearFiltersCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnClearFilters())
        End Get
    End Property

    Public ReadOnly Property ImportCsvCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnImportCsv())
        End Get
    End Property

    Public ReadOnly Property ExportCsvCommand As RelayCommand
        Get
            Return New RelayCommand(Sub(param) OnExportCsv())
        End Get
    End Property
#End Region

#Region "Command Handlers"
    Private Sub OnAddPerson()
        If Not _projectService.IsProjectLoaded Then Return

        Dim newPerson As New Person()
        ' The editor fills the new Person directly, and the person joins the project only when the
        ' dialog returns True.
        If _dialogService.ShowPersonEditor(newPerson) Then
            _projectService.CurrentProject.People.Add(newPerson)
            _projectService.MarkDirty()
            RefreshPeople()
        End If
    End Sub

    Private Sub OnEditPerson(personToEdit As Person)
        If _dialogService.ShowPersonEditor(personToEdit) Then
            _projectService.MarkDirty()
            ' The list is rebuilt because edited fields can change which filters match and what
            ' the list item shows.
            RefreshPeople()
        End If
    End Sub

    Private Sub OnDeletePerson(personToDelete As Person)
        ' Trim drops the joining space when one name part is empty; if both are empty the result
        ' is "", which falls back to the generic wording.
        Dim fullName As String = $"{personToDelete.FirstName} {personToDelete.LastName}".Trim()
        If String.IsNullOrEmpty(fullName) Then fullName = "this person"

        Dim result As Boolean = _dialogService.ShowConfirmation(
            "Delete Person",
            $"Are you sure you want to delete {fullName}? They will be unassigned from all tasks.")

        If Not result Then Return

        ' Remove person from any task assignments
        For Each projectTask As TaskItem In _projectService.CurrentProject.Tasks
            ' Clears the person's id from every task's assignee list first, so no task keeps
            ' pointing at a removed person and the task counts in the rebuilt list stay
            ' consistent.
            projectTask.AssigneeIds.Remove(personToDelete.Id)
        Next

        _projectService.CurrentProject.People.Remove(personToDelete)
        _projectService.MarkDirty()
        RefreshPeople()
    End Sub

    Private Sub OnImportCsv()
        If Not _projectService.IsProjectLoaded Then Return

        Dim filePath As String = _dialogService.ShowOpenFileDialog("CSV Files (*.csv)|*.csv")
        If String.IsNullOrEmpty(filePath) Then Return

        Try
            Dim lines As String() = System.IO.File.ReadAllLines(filePath)
            ' A header row plus at least one data row is required; a shorter file returns without
            ' any message.
            If lines.Length < 2 Then Return

            ' Parse header to column indices
            Dim headers As String() = lines(0).Split(","c)
            Dim nameIdx As Integer = Array.IndexOf(headers, "FirstName")
            Dim lastIdx As Integer = Array.IndexOf(headers, "LastName")
            Dim roleIdx As Integer = Array.IndexOf(headers, "Role")
            Dim deptIdx As Integer = Array.IndexOf(headers, "Department")
            Dim emailIdx As Integer = Array.IndexOf(headers, "Email")
            Dim phoneIdx As Integer = Array.IndexOf(headers, "Phone")

            ' Defaults if headers not found
            If nameIdx < 0 Then nameIdx = 0
            ' Without named columns, the first two cells are taken as first and last name; the
            ' other missing columns stay at -1, which SafeGet turns into empty strings.
            If lastIdx < 0 Then lastIdx = 1

            Dim importedCount As Integer = 0

            For i As Integer = 1 To lines.Length - 1
                Dim parts As String() = SplitCsvLine(lines(i))
                ' Only rows with fewer cells than nameIdx+1 are skipped. A blank line splits into
                ' one empty cell, so with nameIdx 0 it still produces a person with empty fields.
                If parts.Length <= nameIdx Then Continue For

                Dim importedPerson As New Person()
                importedPerson.FirstName = SafeGet(parts, nameIdx)
                importedPerson.LastName = SafeGet(parts, lastIdx)
                importedPerson.Role = SafeGet(parts, roleIdx)
                importedPerson.Department = SafeGet(parts, deptIdx)
                importedPerson.Email = SafeGet(parts, emailIdx)
                importedPerson.Phone = SafeGet(parts, phoneIdx)

                _projectService.CurrentProject.People.Add(importedPerson)
                importedCount += 1
            Next

            If importedCount > 0 Then
                _projectService.MarkDirty()
                RefreshPeople()
            End If

            ' Shown even when no rows were imported, reporting a count of 0.
            _dialogService.ShowMessage("Import Complete", $"Imported {importedCount} people from CSV.")

        Catch ex As Exception
            _dialogService.ShowMessage("Import Error", $"Could not import CSV: {ex.Message}")
        End Try
    End Sub

    Private Sub OnExportCsv()
        If Not _projectService.IsProjectLoaded Then Return

        Dim filePath As String = _dialogService.ShowSaveFileDialog(
            "CSV Files (*.csv)|*.csv", "people.csv")
        If String.IsNullOrEmpty(filePath) Then Return

        Try
            Dim sb As New System.Text.StringBuilder()
            ' The column order here must match the field order in the row below; HourlyRate and
            ' IsActive are written, but import reads neither.
            sb.AppendLine("FirstName,LastName,Role,Department,Email,Phone,HourlyRate,IsActive")

            For Each exportedPerson As Person In _projectService.CurrentProject.People
                ' Every field is wrapped in quotes with inner quotes doubled by Esc, so commas
                ' inside values survive. HourlyRate uses F2 with the current culture, for example
                ' 12.5 becomes "12.50", and IsActive is written as True or False.
                sb.AppendLine($"""{Esc(exportedPerson.FirstName)}"",""{Esc(exportedPerson.LastName)}"",""{Esc(exportedPerson.Role)}"",""{Esc(exportedPerson.Department)}"",""{Esc(exportedPerson.Email)}"",""{Esc(exportedPerson.Phone)}"",""{exportedPerson.HourlyRate:F2}"",""{exportedPerson.IsActive}""")
            Next

            ' Encoding.UTF8 writes a byte order mark; File.ReadAllLines on import detects and
            ' strips it, so the header still matches.
            System.IO.File.WriteAllText(filePath, sb.ToString(), System.Text.Encoding.UTF8)
            _dialogService.ShowMessage("Export Complete", $"Exported {_projectService.CurrentProject.People.Count} people to CSV.")

        Catch ex As Exception
            _dialogService.ShowMessage("Export Error", $"Could not export CSV: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Doubles embedded quotes for a quoted CSV field, for example He said "hi" becomes He said
    ''' ""hi"". Nothing becomes an empty field.
    ''' </summary>
    Private Shared Function Esc(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("""", """""")
    End Function

    ''' <summary>
    ''' Undoes the quoting that SplitCsvLine leaves in place. A negative index (missing column) or
    ''' an index past the row's end gives an empty string. For example, the cell "O""Brien" with
    ''' surrounding spaces is trimmed, loses its outer quotes, and then its doubled quote collapses,
    ''' giving O"Brien.
    ''' </summary>
    Private Shared Function SafeGet(parts As String(), index As Integer) As String
        If index < 0 OrElse index >= parts.Length Then Return String.Empty
        Dim cell As String = parts(index).Trim()
        If cell.StartsWith("""") AndAlso cell.EndsWith("""") Then
            cell = cell.Substring(1, cell.Length - 2)
        End If
        Return cell.Replace("""""", """")
    End Function

    ''' <summary>
    ''' Each quote flips inQuotes and stays in the cell, so commas inside quotes don't split and a
    ''' doubled quote leaves the state unchanged. For example, "a,b",c yields the cells "a,b" (still
    ''' quoted) and c.
    ''' </summary>
    Private Shared Function SplitCsvLine(line As String) As String()
        Dim result As New List(Of String)()
        Dim current As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False

        For Each c As Char In line
            If c = """"c Then
                inQuotes = Not inQuotes
                current.Append(c)
            ElseIf c = ","c AndAlso Not inQuotes Then
                result.Add(current.ToString())
                current.Clear()
            Else
                current.Append(c)
            End If
        Next
        ' Adds the last cell after the loop, which also makes an empty line return one empty cell
        ' rather than none.
        result.Add(current.ToString())
        Return result.ToArray()
    End Function

    ''' <summary>
    ''' Writes the backing fields directly and raises the notifications itself, so the setters don't
    ''' each run ApplyFilters; a single pass runs at the end. GroupByDepartment is left as it is.
    ''' </summary>
    Private Sub OnClearFilters()
        _searchText = String.Empty
        OnPropertyChanged(NameOf(SearchText))
        _filterDepartment = Nothing
        OnPropertyChanged(NameOf(FilterDepartment))
        _filterActive = Nothing
        OnPropertyChanged(NameOf(FilterActive))
        ApplyFilters()
    End Sub
#End Region

#Region "Filtering"
    Private Sub RefreshPeople()
        If _projectService.IsProjectLoaded Then
            Dim depts As New ObservableCollection(Of String)
            ' The leading empty entry lets the user choose "no department", because an empty
            ' FilterDepartment turns the department filter off.
            depts.Add(String.Empty)
            For Each d As String In _projectService.CurrentProject.Settings.Departments
                depts.Add(d)
            Next
            ' Replaces the whole collection; the current FilterDepartment value is kept even if it
            ' is no longer in the list.
            AvailableDepartments = depts
        End If

        ApplyFilters()
    End Sub

    Private Sub ApplyFilters()
        If Not _projectService.IsProjectLoaded Then
            FilteredPeople = New ObservableCollection(Of PersonListItem)()
            Return
        End If

        Dim currentProject As Project = _projectService.CurrentProject
        ' The filters below stack deferred Where clauses, and none of them run until the loop that
        ' builds the list items.
        Dim people As IEnumerable(Of Person) = currentProject.People.AsEnumerable()

        ' Search
        If Not String.IsNullOrWhiteSpace(SearchText) Then
            ' Matching ignores case by lowering both sides and checks first name, last name, role
            ' and email; department and phone are not searched.
            Dim search As String = SearchText.ToLower()
            people = people.Where(
                Function(p) p.FirstName.ToLower().Contains(search) OrElse
                            p.LastName.ToLower().Contains(search) OrElse
                            p.Role.ToLower().Contains(search) OrElse
                            p.Email.ToLower().Contains(search))
        End If

        ' Department
        If Not String.IsNullOrEmpty(FilterDepartment) Then
            people = people.Where(Function(p) String.Equals(p.Department, FilterDepartment, StringComparison.OrdinalIgnoreCase))
        End If

        ' Active
        If FilterActive.HasValue Then
            people = people.Where(Function(p) p.IsActive = FilterActive.Value)
        End If

        ' Build list items with task counts
        Dim items As New ObservableCollection(Of PersonListItem)()
        For Each listedPerson In people
            ' A deferred query that is enumerated twice, once by Count and once by the hours loop.
            ' Tasks marked Done and tasks with no assignee list are excluded.
            Dim personTasks = currentProject.Tasks.Where(Function(t) t.AssigneeIds IsNot Nothing AndAlso
                                                                     t.AssigneeIds.Contains(listedPerson.Id) AndAlso
                                                                     t.Status <> Models.Enums.TaskStatus.Done)
            Dim activeCount As Integer = personTasks.Count()
            ' For example, open tasks estimated at 8 hours and with no estimate, plus a Done task
            ' at 10 hours, give activeCount 2 and pendingHrs 8.
            Dim pendingHrs As Double = 0
            For Each openTask In personTasks
                If openTask.EstimatedHours.HasValue Then
                    pendingHrs += openTask.EstimatedHours.Value
                End If
            Next

            items.Add(New PersonListItem() With {
                .Person = listedPerson,
                .ActiveTaskCount = activeCount,
                .PendingHours = pendingHrs})
        Next

        FilteredPeople = items
    End Sub

    Private Function GetPersonFromParam(param As Object) As Person
        If TypeOf param Is Person Then Return CType(param, Person)
        If TypeOf param Is PersonListItem Then Return CType(param, PersonListItem).Person
        Return Nothing
    End Function
#End Region

#Region "Navigation"
    Public Overrides Sub OnNavigatedTo(parameter As Object)
        If TypeOf parameter Is Guid Then
            Dim personId As Guid = CType(parameter, Guid)
            ' Searches only the currently filtered list, so a person hidden by the filters or an
            ' unknown id sets SelectedPerson to Nothing; a parameter that is not a Guid leaves the
            ' selection as it was.
            SelectedPerson = FilteredPeople.FirstOrDefault(Function(p) p.Person.Id = personId)
        End If
    End Sub
#End Region
End Class

''' <summary>
''' A snapshot row for the list: the task count and hours are fixed when ApplyFilters runs and don't
''' change until the list is rebuilt, and these plain properties raise no change notifications.
''' </summary>
Public Class PersonListItem
    Public Property Person As Person
    Public Property ActiveTaskCount As Integer
    Public Property PendingHours As Double

    Public ReadOnly Property FullName As String
        Get
            Return $"{Person.FirstName} {Person.LastName}".Trim()
        End Get
    End Property

    ''' <summary>
    ''' Thresholds on PendingHours: 40 or more is High, 20 up to just under 40 is Medium, and
    ''' anything lower is Low. For example, 20 gives Medium, 39.5 gives Medium and 40 gives High.
    ''' </summary>
    Public ReadOnly Property WorkloadLevel As String
        Get
            If PendingHours >= 40 Then Return "High"
            If PendingHours >= 20 Then Return "Medium"
            Return "Low"
        End Get
    End Property
End Class
End Namespace
