' Turns a Project into export files: CSV sheets for tasks, budget, people and assets, a JSON asset
' manifest, and three PDF reports laid out with QuestPDF's fluent API. Each export reads only the
' project it is given and builds the whole text or document in memory. It then writes the result
' to filePath in one call, replacing any existing file. The shared helpers quote CSV values and
' resolve phase and person ids against the project's own Phases and People lists. The constructor
' sets QuestPDF's license, and that must happen before any PDF export runs.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.Services.Interfaces
Imports QuestPDF.Fluent
Imports QuestPDF.Helpers
Imports QuestPDF.Infrastructure
Imports System.Text
Imports System.Text.Json

Namespace Services
    ''' <summary>
    ''' Holds no state of its own; every export takes the project and target path as arguments, so
    ''' one instance can serve any number of projects.
    ''' </summary>
    Public Class ReportService
        Implements IReportService

        Public Sub New()
            ' QuestPDF.Settings.License is a static, process-wide setting, so constructing this
            ' service once covers every PDF it or any other instance generates afterwards.
            QuestPDF.Settings.License = QuestPDF.Infrastructure.LicenseType.Community
        End Sub

        ' ── CSV Exports ─────────────────────────────────────────────────
        Public Sub ExportTaskReportCsv(project As Project, filePath As String) Implements IReportService.ExportTaskReportCsv
            Dim sb As New StringBuilder()
            ' Ten columns; the row built below must emit its fields in exactly this order or
            ' values land under the wrong heading.
            sb.AppendLine("Title,Status,Priority,Phase,Department,DueDate,EstimatedHours,ActualHours,Assignees,Tags")

            ' One row per task, in the order the project's task list holds them.
            For Each t In project.Tasks
                ' A phase id that matches no phase yields an empty Phase field rather than an
                ' error.
                Dim phaseName = GetPhaseName(project, t.PhaseId)
                ' Resolves each assignee id to a display name; ids with no matching person are
                ' dropped, and an empty or null list gives an empty field.
                Dim assignees = GetAssigneeNames(project, t.AssigneeIds)
                ' All tags share one CSV field, separated by "; ", so a null tag list becomes an
                ' empty field.
                Dim tags = If(t.Tags IsNot Nothing, String.Join("; ", t.Tags), "")

                ' Every field is wrapped in double quotes, and Esc doubles any quote inside a
                ' value, so commas and semicolons stay in one field. For example, a title Rig
                ' "hero" is written as "Rig ""hero""". Status and Priority are written as their
                ' enum names. Dates use yyyy-MM-dd, and hours get one decimal, so 8 becomes "8.0"
                ' and 7.5 stays "7.5". A missing value gives an empty quoted field.
                sb.AppendLine($"""{Esc(t.Title)}"",""{t.Status}"",""{t.Priority}"",""{Esc(phaseName)}"",""{Esc(t.Department)}"",""{If(t.DueDate.HasValue, t.DueDate.Value.ToString("yyyy-MM-dd"), "")}"",""{If(t.EstimatedHours.HasValue, t.EstimatedHours.Value.ToString("F1"), "")}"",""{If(t.ActualHours.HasValue, t.ActualHours.Value.ToString("F1"), "")}"",""{Esc(assignees)}"",""{Esc(tags)}""")
            Next

            ' Encoding.UTF8 writes a byte order mark at the start of the file, ahead of the header
            ' row.
            IO.File.WriteAllText(filePath, sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Flattens categories and expenses into one sheet: each expense gets its own row, with its
        ''' category's name and planned amount repeated.
        ''' </summary>
        Public Sub ExportBudgetReportCsv(project As Project, filePath As String) Implements IReportService.ExportBudgetReportCsv
            Dim sb As New StringBuilder()
            sb.AppendLine("Category,PlannedAmount,ExpenseDescription,ExpenseAmount,ExpenseDate,Vendor")

            For Each cat In project.BudgetCategories
                ' A category with no expenses still gets one row, with the four expense columns
                ' left as empty quoted fields, so every category appears in the export.
                If cat.Expenses.Count = 0 Then
                    sb.AppendLine($"""{Esc(cat.Name)}"",""{cat.PlannedAmount:F2}"","""","""","""",""""")
                Else
                    For Each ex In cat.Expenses
                        ' For example, a "Catering" category planned at 500 with two expenses
                        ' produces two rows, both starting "Catering","500.00", each followed by
                        ' its own expense details.
                        sb.AppendLine($"""{Esc(cat.Name)}"",""{cat.PlannedAmount:F2}"",""{Esc(ex.Description)}"",""{ex.Amount:F2}"",""{ex.Date:yyyy-MM-dd}"",""{Esc(ex.Vendor)}""")
                    Next
                End If
            Next

            IO.File.WriteAllText(filePath, sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' One row per person, inactive people included; HourlyRate gets two decimals and IsActive
        ''' is written as the Boolean's text, True or False.
        ''' </summary>
        Public Sub ExportPeopleReportCsv(project As Project, filePath As String) Implements IReportService.ExportPeopleReportCsv
            Dim sb As New StringBuilder()
            sb.AppendLine("FirstName,LastName,Role,Department,Email,Phone,HourlyRate,IsActive")

            For Each p In project.People
                ' Esc turns null name, contact or role values into empty fields, so a person with
                ' no phone still yields eight columns.
                sb.AppendLine($"""{Esc(p.FirstName)}"",""{Esc(p.LastName)}"",""{Esc(p.Role)}"",""{Esc(p.Department)}"",""{Esc(p.Email)}"",""{Esc(p.Phone)}"",""{p.HourlyRate:F2}"",""{p.IsActive}""")
            Next

            IO.File.WriteAllText(filePath, sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Same row pattern as the other CSV exports; AssetType and Status are written as enum
        ''' names and the free-text fields go through Esc.
        ''' </summary>
        Public Sub ExportAssetManifestCsv(project As Project, filePath As String) Implements IReportService.ExportAssetManifestCsv
            Dim sb As New StringBuilder()
            sb.AppendLine("Name,Type,Status,Department,Version,FilePath,Description")

            For Each a In project.Assets
                sb.AppendLine($"""{Esc(a.Name)}"",""{a.AssetType}"",""{a.Status}"",""{Esc(a.Department)}"",""{Esc(a.Version)}"",""{Esc(a.FilePath)}"",""{Esc(a.Description)}""")
            Next

            IO.File.WriteAllText(filePath, sb.ToString(), Encoding.UTF8)
        End Sub

        ''' <summary>
        ''' Writes the same seven asset fields as the CSV manifest, but as a JSON array with one
        ''' object per asset.
        ''' </summary>
        Public Sub ExportAssetManifestJson(project As Project, filePath As String) Implements IReportService.ExportAssetManifestJson
            ' Camel case turns the projected property names into name, type, status and so on;
            ' indentation puts one property on each line.
            Dim options As New JsonSerializerOptions With {
                .WriteIndented = True,
                .PropertyNamingPolicy = JsonNamingPolicy.CamelCase
            }
            ' Projects each asset into an anonymous object so that only these fields are written,
            ' and converts the enums to strings, because System.Text.Json would otherwise write
            ' enums as numbers.
            Dim data = project.Assets.Select(Function(a) New With {
                .Name = a.Name,
                .Type = a.AssetType.ToString(),
                .Status = a.Status.ToString(),
                .Department = a.Department,
                .Version = a.Version,
                .FilePath = a.FilePath,
                .Description = a.Description
            }).ToList()

            ' Unlike the CSV path, a null string here is serialized as JSON null rather than an
            ' empty string, and an empty asset list gives "[]".
            Dim json = JsonSerializer.Serialize(data, options)
            IO.File.WriteAllText(filePath, json, Encoding.UTF8)
        End Sub

        ' ── PDF Exports ─────────────────────────────────────────────────
        Public Sub ExportProjectSummaryPdf(project As Project, filePath As String) Implements IReportService.ExportProjectSummaryPdf
            ' All summary figures are computed up front, before the document is composed, so the
            ' layout lambdas below only format values.
            Dim totalTasks = project.Tasks.Count
            Dim completedTasks = project.Tasks.Where(Function(t) t.Status = TaskStatus.Done).Count()
            ' A project with no tasks shows 0% instead of dividing by zero. For example, 1 of 3
            ' tasks done gives 33.33, which the F0 format below shows as 33.
            Dim taskProgress = If(totalTasks > 0, CDbl(completedTasks) / totalTasks * 100, 0)
            ' Both totals simply add the per-category amounts, so an empty category list gives 0
            ' for planned, spent and remaining.
            Dim totalPlanned = project.BudgetCategories.Sum(Function(c) c.PlannedAmount)
            Dim totalActual = project.BudgetCategories.Sum(Function(c) c.ActualAmount)
            ' A task counts as overdue only if it has a due date strictly before today's local
            ' date and is not Done. Tasks due today, or with no due date, are never counted.
            Dim overdue = project.Tasks.Where(Function(t) t.DueDate.HasValue AndAlso t.DueDate.Value < Date.Today AndAlso t.Status <> TaskStatus.Done).Count()

            ' Document.Create only records the composition lambdas; GeneratePdf at the end of the
            ' chain runs them, lays out the pages and writes the file to filePath.
            Document.Create(Sub(container)
                                container.Page(Sub(page)
                                                   ' A4 page with a 40 point margin; the 11 point
                                                   ' default applies to every Text call that does not
                                                   ' set its own size.
                                                   page.Size(PageSizes.A4)
                                                   page.Margin(40)
                                                   page.DefaultTextStyle(Function(s) s.FontSize(11))

                                                   ' Header and footer content is repeated on every
                                                   ' page when the content runs past one page.
                                                   page.Header().Text($"{project.Name} — Project Summary").FontSize(22).Bold()

                                                   page.Content().PaddingVertical(10).Column(Sub(col)
                                                                                                 col.Spacing(8)
                                                                                                 col.Item().Text($"Description: {project.Description}")
                                                                                                 ' Date.MinValue is treated as an unset date and
                                                                                                 ' printed as N/A instead of year 1.
                                                                                                 col.Item().Text($"Start: {If(project.StartDate = Date.MinValue, "N/A", project.StartDate.ToString("MMM dd, yyyy"))}  |  End: {If(project.EndDate = Date.MinValue, "N/A", project.EndDate.ToString("MMM dd, yyyy"))}")
                                                                                                 col.Item().LineHorizontal(1)
                                                                                                 col.Item().Text("Progress").FontSize(14).Bold()
                                                                                                 col.Item().Text($"Tasks: {completedTasks} / {totalTasks} completed ({taskProgress:F0}%)")
                                                                                                 col.Item().Text($"Overdue tasks: {overdue}")
                                                                                                 col.Item().LineHorizontal(1)
                                                                                                 col.Item().Text("Budget").FontSize(14).Bold()
                                                                                                 ' The C format uses the current culture's currency
                                                                                                 ' symbol and layout. Remaining goes negative when
                                                                                                 ' spending exceeds plan; for example, planned 1000
                                                                                                 ' and spent 1200 show a remaining amount of minus
                                                                                                 ' 200.
                                                                                                 col.Item().Text($"Planned: {totalPlanned:C}  |  Spent: {totalActual:C}  |  Remaining: {totalPlanned - totalActual:C}")
                                                                                                 col.Item().LineHorizontal(1)
                                                                                                 col.Item().Text("Milestones").FontSize(14).Bold()
                                                                                                 ' Milestones are listed by target date, and OrderBy
                                                                                                 ' is stable, so milestones sharing a date keep their
                                                                                                 ' list order; completed ones get a check mark, the
                                                                                                 ' rest an open circle.
                                                                                                 For Each m In project.Milestones.OrderBy(Function(ms) ms.TargetDate)
                                                                                                     Dim status = If(m.IsCompleted, "✓", "○")
                                                                                                     col.Item().Text($"  {status} {m.Name} — {m.TargetDate:MMM dd, yyyy}")
                                                                                                 Next
                                                                                                 col.Item().LineHorizontal(1)
                                                                                                 col.Item().Text("Team").FontSize(14).Bold()
                                                                                                 ' Only active people are counted as members, while
                                                                                                 ' the asset count includes every tracked asset
                                                                                                 ' regardless of status.
                                                                                                 col.Item().Text($"{project.People.Where(Function(p) p.IsActive).Count()} active members")
                                                                                                 col.Item().Text($"{project.Assets.Count} assets tracked")
                                                                                             End Sub)

                                                   ' The timestamp is local time at the moment the
                                                   ' document is generated, not the project's dates.
                                                   page.Footer().AlignCenter().Text($"Generated {DateTime.Now:MMM dd, yyyy HH:mm}")
                                               End Sub)
                            End Sub).GeneratePdf(filePath)
        End Sub

        ''' <summary>
        ''' Prints one table row per task on landscape A4 with a smaller 9 point font so six columns
        ''' fit across the page.
        ''' </summary>
        Public Sub ExportTaskReportPdf(project As Project, filePath As String) Implements IReportService.ExportTaskReportPdf
            Document.Create(Sub(container)
                                container.Page(Sub(page)
                                                   page.Size(PageSizes.A4.Landscape())
                                                   page.Margin(30)
                                                   page.DefaultTextStyle(Function(s) s.FontSize(9))

                                                   page.Header().Text($"{project.Name} — Task Report").FontSize(18).Bold()

                                                   page.Content().PaddingVertical(10).Table(Sub(table)
                                                                                                table.ColumnsDefinition(Sub(cols)
                                                                                                                            ' Widths are relative: the parts add up to 9.5, so
                                                                                                                            ' Title takes 3/9.5, about 32% of the width, and
                                                                                                                            ' each 1.5 column takes about 16%.
                                                                                                                            cols.RelativeColumn(3)
                                                                                                                            cols.RelativeColumn(1)
                                                                                                                            cols.RelativeColumn(1)
                                                                                                                            cols.RelativeColumn(1.5)
                                                                                                                            cols.RelativeColumn(1.5)
                                                                                                                            cols.RelativeColumn(1.5)
                                                                                                                        End Sub)

                                                                                                ' A table header in QuestPDF is repeated at the top
                                                                                                ' of each page the table spans.
                                                                                                table.Header(Sub(header)
                                                                                                                 header.Cell().Text("Title").Bold()
                                                                                                                 header.Cell().Text("Status").Bold()
                                                                                                                 header.Cell().Text("Priority").Bold()
                                                                                                                 header.Cell().Text("Phase").Bold()
                                                                                                                 header.Cell().Text("Department").Bold()
                                                                                                                 header.Cell().Text("Due Date").Bold()
                                                                                                             End Sub)

                                                                                                ' Cells fill the table left to right and wrap after
                                                                                                ' six, so each task must add exactly six cells;
                                                                                                ' adding or removing one would shift every later
                                                                                                ' row.
                                                                                                For Each t In project.Tasks
                                                                                                    table.Cell().Text(t.Title)
                                                                                                    table.Cell().Text(t.Status.ToString())
                                                                                                    table.Cell().Text(t.Priority.ToString())
                                                                                                    ' Uses the same phase lookup as the CSV export, so
                                                                                                    ' an unknown phase id prints an empty cell.
                                                                                                    table.Cell().Text(GetPhaseName(project, t.PhaseId))
                                                                                                    table.Cell().Text(t.Department)
                                                                                                    ' The due date is shown without a year to keep the
                                                                                                    ' column narrow, and a task without one gets an
                                                                                                    ' empty cell to preserve the six-cell row.
                                                                                                    table.Cell().Text(If(t.DueDate.HasValue, t.DueDate.Value.ToString("MMM dd"), ""))
                                                                                                Next
                                                                                            End Sub)

                                                   page.Footer().AlignCenter().Text($"Generated {DateTime.Now:MMM dd, yyyy HH:mm}")
                                               End Sub)
                            End Sub).GeneratePdf(filePath)
        End Sub

        ''' <summary>
        ''' For each category, prints a bold summary line with planned, actual and variance amounts,
        ''' followed by either a table of its expenses or a short italic note.
        ''' </summary>
        Public Sub ExportBudgetReportPdf(project As Project, filePath As String) Implements IReportService.ExportBudgetReportPdf
            Document.Create(Sub(container)
                                container.Page(Sub(page)
                                                   page.Size(PageSizes.A4)
                                                   page.Margin(40)
                                                   page.DefaultTextStyle(Function(s) s.FontSize(10))

                                                   page.Header().Text($"{project.Name} — Budget Report").FontSize(18).Bold()

                                                   page.Content().PaddingVertical(10).Column(Sub(col)
                                                                                                 col.Spacing(12)
                                                                                                 For Each cat In project.BudgetCategories
                                                                                                     ' ActualAmount and Variance are read from the
                                                                                                     ' category as they are, not computed here, so this
                                                                                                     ' line and the summary report agree with whatever
                                                                                                     ' the category reports.
                                                                                                     col.Item().Text($"{cat.Name}  (Planned: {cat.PlannedAmount:C}  |  Actual: {cat.ActualAmount:C}  |  Variance: {cat.Variance:C})").Bold()
                                                                                                     If cat.Expenses.Count > 0 Then
                                                                                                         ' Each category gets its own four-column nested
                                                                                                         ' table, so its column widths and header are
                                                                                                         ' independent of the other categories.
                                                                                                         col.Item().Table(Sub(t)
                                                                                                                              t.ColumnsDefinition(Sub(cols)
                                                                                                                                                      cols.RelativeColumn(3)
                                                                                                                                                      cols.RelativeColumn(1)
                                                                                                                                                      cols.RelativeColumn(1.5)
                                                                                                                                                      cols.RelativeColumn(2)
                                                                                                                                                  End Sub)
                                                                                                                              t.Header(Sub(h)
                                                                                                                                           h.Cell().Text("Description")
                                                                                                                                           h.Cell().Text("Amount")
                                                                                                                                           h.Cell().Text("Date")
                                                                                                                                           h.Cell().Text("Vendor")
                                                                                                                                       End Sub)
                                                                                                                              ' Four cells per expense, matching the four columns
                                                                                                                              ' defined above; the amount uses the culture
                                                                                                                              ' currency format and the date includes the year.
                                                                                                                              For Each ex In cat.Expenses
                                                                                                                                  t.Cell().Text(ex.Description)
                                                                                                                                  t.Cell().Text($"{ex.Amount:C}")
                                                                                                                                  t.Cell().Text(ex.Date.ToString("MMM dd, yyyy"))
                                                                                                                                  t.Cell().Text(ex.Vendor)
                                                                                                                              Next
                                                                                                                          End Sub)
                                                                                                     Else
                                                                                                         ' Shown instead of an empty table, so a category
                                                                                                         ' with no expenses is still visibly accounted for.
                                                                                                         col.Item().Text("  No expenses recorded.").Italic()
                                                                                                     End If
                                                                                                 Next
                                                                                             End Sub)

                                                   page.Footer().AlignCenter().Text($"Generated {DateTime.Now:MMM dd, yyyy HH:mm}")
                                               End Sub)
                            End Sub).GeneratePdf(filePath)
        End Sub

        ' ── Helpers ─────────────────────────────────────────────────────
        Private Shared Function Esc(value As String) As String
            ' Turns null into an empty string, so the CSV writers can pass optional fields without
            ' checking them first.
            If value Is Nothing Then Return ""
            ' Doubling each quote is the standard CSV escape for a value inside a quoted field;
            ' line breaks are left as they are and stay inside the quotes.
            Return value.Replace("""", """""")
        End Function

        Private Shared Function GetPhaseName(project As Project, phaseId As Guid) As String
            ' Linear search of the project's phases, repeated once per task; an id that matches no
            ' phase, such as Guid.Empty, returns an empty name.
            Dim phase = project.Phases.FirstOrDefault(Function(p) p.Id = phaseId)
            Return If(phase IsNot Nothing, phase.Name, "")
        End Function

        Private Shared Function GetAssigneeNames(project As Project, assigneeIds As List(Of Guid)) As String
            ' Returns early for a null or empty id list, so callers never see a dangling
            ' separator.
            If assigneeIds Is Nothing OrElse assigneeIds.Count = 0 Then Return ""
            Dim names As New List(Of String)
            For Each id In assigneeIds
                Dim person = project.People.FirstOrDefault(Function(p) p.Id = id)
                ' Trim removes the joining space when either name part is empty, so "Ana " becomes
                ' "Ana"; ids with no matching person are skipped, and a repeated id lists that
                ' person twice.
                If person IsNot Nothing Then names.Add($"{person.FirstName} {person.LastName}".Trim())
            Next
            ' Uses the same "; " separator as the tag list, so both multi-value CSV columns split
            ' the same way.
            Return String.Join("; ", names)
        End Function
    End Class
End Namespace
