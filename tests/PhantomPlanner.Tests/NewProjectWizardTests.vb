Imports Phantom_Planner.Models.Enums
Imports Phantom_Planner.ViewModels
Imports Xunit

Public Class NewProjectWizardTests

    <Fact>
    Public Sub EachTemplateGivesItsPhasesDepartmentsAndCategories()
        ' Each row gives a template, a phase it must create, a department it must add (Nothing
        ' means the department list must stay empty), and a budget category it must create.
        Dim expected = {
            (ProjectTemplate.GameDevelopment, "Concept", "Programming", "QA / Testing"),
            (ProjectTemplate.FilmTVProduction, "Post-Production", "Cinematography", "Locations"),
            (ProjectTemplate.Animation, "Compositing", "BG Art", "Voice Acting"),
            (ProjectTemplate.MusicAlbum, "Mastering", "Engineering", "Studio Rental"),
            (ProjectTemplate.GeneralCreative, "Review", Nothing, "General")
        }
        For Each row In expected
            ' The template starts as a different one, so assigning row.Item1 below is always a
            ' real change of value, even for the default template.
            Dim wizard As New NewProjectWizardViewModel() With {
                .SelectedTemplate = If(row.Item1 = ProjectTemplate.GeneralCreative, ProjectTemplate.MusicAlbum, ProjectTemplate.GeneralCreative)
            }
            wizard.SelectedTemplate = row.Item1
            wizard.ProjectName = "Night Shift"
            wizard.StartDate = #2027-01-04#
            wizard.EndDate = #2027-06-30#

            ' The name, template and dates are expected to be copied unchanged into the built
            ' project.
            Dim project = wizard.BuildProject()

            Assert.Equal("Night Shift", project.Name)
            Assert.Equal(row.Item1, project.Template)
            Assert.Equal(#2027-01-04#, project.StartDate)
            Assert.Equal(#2027-06-30#, project.EndDate)
            Assert.Contains(project.Phases, Function(p) p.Name = row.Item2)
            ' GeneralCreative adds no departments, so the test checks for an empty list instead of
            ' looking for one department.
            If row.Item3 Is Nothing Then
                Assert.Empty(project.Settings.Departments)
            Else
                Assert.Contains(row.Item3, project.Settings.Departments)
            End If
            Assert.Contains(project.BudgetCategories, Function(c) c.Name = row.Item4)
        Next
    End Sub
End Class
