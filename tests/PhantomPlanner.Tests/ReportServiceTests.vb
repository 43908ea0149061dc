Imports System.IO
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services
Imports UglyToad.PdfPig
Imports Xunit

Public Class ReportServiceTests

    ''' <summary>
    ''' Builds a small project that covers the cases the exports must handle: quotes inside text,
    ''' one task with two assignees in a phase, two overdue tasks, an expense with commas and
    ''' quotes, and a category with no expenses.
    ''' </summary>
    Private Shared Function SampleProject() As Project
        Dim project As New Project With {.Name = "Night Shift", .Description = "A short film"}
        Dim phase As New Phase With {.Name = "Production"}
        project.Phases.Add(phase)
        ' The quotes in the role test CSV quote doubling in the people export.
        Dim ann As New Person With {.FirstName = "Ann", .LastName = "Lee", .Role = "Director ""AL"""}
        Dim bo As New Person With {.FirstName = "Bo", .LastName = "Kim"}
        project.People.Add(ann)
        project.People.Add(bo)
        ' This Done task with two assignees is the single completed task among the three.
        Dim shoot As New TaskItem With {.Title = "Shoot ""night"" scene", .PhaseId = phase.Id, .Status = TaskStatus.Done}
        shoot.AssigneeIds.Add(ann.Id)
        shoot.AssigneeIds.Add(bo.Id)
        project.Tasks.Add(shoot)
        ' Both due dates lie before today on whatever day the test runs, so these two open tasks
        ' always count as overdue.
        project.Tasks.Add(New TaskItem With {.Title = "Edit trailer", .DueDate = Date.Today.AddDays(-3)})
        project.Tasks.Add(New TaskItem With {.Title = "Book venue", .DueDate = Date.Today.AddDays(-1)})
        Dim crew As New BudgetCategory With {.Name = "Crew", .PlannedAmount = 1000D}
        ' The comma in the description and the quotes in the vendor test field quoting in both CSV
        ' and PDF output.
        crew.Expenses.Add(New Expense With {.Description = "Gaffer, day 1", .Amount = 250D, .Vendor = "Lights ""R"" Us"})
        project.BudgetCategories.Add(crew)
        ' Catering has no expenses, so the budget PDF must print its line for a category with no
        ' expenses.
        project.BudgetCategories.Add(New BudgetCategory With {.Name = "Catering", .PlannedAmount = 300D})
        project.Milestones.Add(New Milestone With {.Name = "Picture lock", .TargetDate = #2027-05-01#})
        project.Assets.Add(New Asset With {.Name = "Poster ""v2""", .AssetType = AssetType.ConceptArt, .Version = "2"})
        Return project
    End Function

    ''' <summary>
    ''' Extracts the text of each page with PdfPig, so the assertions can search what the PDF
    ''' actually renders.
    ''' </summary>
    Private Shared Function PdfPages(path As String) As List(Of String)
        Using document = PdfDocument.Open(path)
            Return document.GetPages().Select(Function(p) p.Text).ToList()
        End Using
    End Function

    <Fact>
    Public Sub SummaryPdfHoldsNameTaskCountOverdueAndMilestones()
        Using folder As New TestFolder()
            Dim path = folder.PathOf("summary.pdf")
            Call New ReportService().ExportProjectSummaryPdf(SampleProject(), path)

            Dim text = String.Join(" ", PdfPages(path))
            Assert.Contains("Night Shift", text)
            ' The sample has three tasks and one is Done, so 1 of 3 shows as 33%.
            Assert.Contains("Tasks: 1 / 3 completed (33%)", text)
            Assert.Contains("Overdue tasks: 2", text)
            Assert.Contains("Picture lock", text)
        End Using
    End Sub

    <Fact>
    Public Sub SummaryPdfMarksACompletedMilestoneWithACheck()
        Using folder As New TestFolder()
            Dim project = SampleProject()
            project.Milestones.Add(New Milestone With {.Name = "Script locked", .TargetDate = #2027-02-01#, .IsCompleted = True})
            Dim path = folder.PathOf("summary.pdf")
            Call New ReportService().ExportProjectSummaryPdf(project, path)

            Dim text = String.Join(" ", PdfPages(path))
            ' The milestone marked complete must be rendered with a check mark.
            Assert.Contains("✓", text)
            Assert.Contains("Script locked", text)
        End Using
    End Sub

    <Fact>
    Public Sub TaskReportPdfListsEveryTaskAcrossPages()
        Using folder As New TestFolder()
            Dim project = SampleProject()
            ' The 80 extra tasks bring the total to 83, enough to push the report past one page.
            For i = 1 To 80
                project.Tasks.Add(New TaskItem With {.Title = $"Storyboard panel {i:000}"})
            Next
            Dim path = folder.PathOf("tasks.pdf")
            Call New ReportService().ExportTaskReportPdf(project, path)

            Dim pages = PdfPages(path)
            ' More than one page proves the report paginates; every title is then searched in the
            ' text of all pages joined together.
            Assert.True(pages.Count > 1)
            Dim text = String.Join(" ", pages)
            ' The project name must appear on the first page.
            Assert.Contains("Night Shift", pages(0))
            For Each task In project.Tasks
                Assert.Contains(task.Title, text)
            Next
            ' The phase name must appear in the report, taken from the task's PhaseId.
            Assert.Contains("Production", text)
        End Using
    End Sub

    <Fact>
    Public Sub BudgetPdfListsCategoriesExpensesAndEmptyCategories()
        Using folder As New TestFolder()
            Dim path = folder.PathOf("budget.pdf")
            Call New ReportService().ExportBudgetReportPdf(SampleProject(), path)

            Dim text = String.Join(" ", PdfPages(path))
            Assert.Contains("Night Shift", text)
            Assert.Contains("Crew", text)
            Assert.Contains("Gaffer, day 1", text)
            Assert.Contains("Lights ""R"" Us", text)
            Assert.Contains("Catering", text)
            Assert.Contains("No expenses recorded.", text)
        End Using
    End Sub

    <Fact>
    Public Sub CsvAndJsonExportsHoldAHeaderAndOneRowPerItem()
        Using folder As New TestFolder()
            Dim project = SampleProject()
            Dim reports As New ReportService()
            Dim tasks = folder.PathOf("tasks.csv")
            Dim budget = folder.PathOf("budget.csv")
            Dim people = folder.PathOf("people.csv")
            Dim assets = folder.PathOf("assets.csv")
            Dim manifest = folder.PathOf("assets.json")
            reports.ExportTaskReportCsv(project, tasks)
            reports.ExportBudgetReportCsv(project, budget)
            reports.ExportPeopleReportCsv(project, people)
            reports.ExportAssetManifestCsv(project, assets)
            reports.ExportAssetManifestJson(project, manifest)
            Dim taskLines = File.ReadAllLines(tasks)
            Dim budgetLines = File.ReadAllLines(budget)
            Dim peopleLines = File.ReadAllLines(people)
            Dim assetLines = File.ReadAllLines(assets)

            ' A header plus one line for each of the three tasks gives 4 lines.
            Assert.Equal(4, taskLines.Length)
            Assert.StartsWith("Title,Status,", taskLines(0))
            ' Every field is quoted and inner quotes are doubled; the status is written by name
            ' and the phase by its name, not its Id.
            Assert.StartsWith("""Shoot """"night"""" scene"",""Done"",""None"",""Production"",", taskLines(1))
            ' Assignee Ids are resolved to full names and joined with a semicolon inside one
            ' quoted field.
            Assert.Contains("""Ann Lee; Bo Kim""", taskLines(1))

            ' The first field of each line, with quotes trimmed, gives the header and then the
            ' categories in the order they were added; Catering gets a line even though it has no
            ' expenses.
            Assert.Equal({"Category", "Crew", "Catering"},
                         budgetLines.Select(Function(l) l.Split(","c)(0).Trim(""""c)))
            ' Crew's line carries its single expense and ends with the vendor, with the quotes
            ' doubled.
            Assert.EndsWith("""Lights """"R"""" Us""", budgetLines(1))

            ' A header plus the two people gives 3 lines.
            Assert.Equal(3, peopleLines.Length)
            Assert.StartsWith("""Ann"",""Lee"",""Director """"AL"""""",", peopleLines(1))

            ' A header plus the single asset gives 2 lines; the asset type is written by its enum
            ' name.
            Assert.Equal(2, assetLines.Length)
            Assert.StartsWith("""Poster """"v2"""""",""ConceptArt"",", assetLines(1))

            ' The JSON manifest is a top-level array with one object per asset, and the type is
            ' stored as the enum name rather than a number.
            Using json = Text.Json.JsonDocument.Parse(File.ReadAllText(manifest))
                Dim asset = Assert.Single(json.RootElement.EnumerateArray())
                Assert.Equal("Poster ""v2""", asset.GetProperty("name").GetString())
                Assert.Equal("ConceptArt", asset.GetProperty("type").GetString())
            End Using
        End Using
    End Sub
End Class
