' Supplies starter phases, departments and budget categories for a new project, chosen by a Select
' Case on the ProjectTemplate value. Each call builds fresh lists, so callers may modify them
' freely. Phases and budget categories get a zero-based SortOrder matching their position, and
' phases also receive a color from a fixed palette through BuildPhases.
Imports Phantom_Planner.Models
Imports Phantom_Planner.Models.Enums

Namespace Services
''' <summary>
''' Returns template-specific default data for new projects.
''' </summary>
Public Class TemplateService

    ''' <summary>
    ''' Returns the default phases for the given template.
    ''' </summary>
    Public Function GetDefaultPhases(template As ProjectTemplate) As List(Of Phase)
        Dim phases As New List(Of Phase)()

        ' Any enum value not listed here returns an empty list.
        Select Case template
            Case ProjectTemplate.GameDevelopment
                ' The argument order becomes SortOrder, so Concept is 0 and Post-Launch is 6.
                phases.AddRange(BuildPhases("Concept", "Pre-Production", "Production",
                    "Alpha", "Beta", "Gold", "Post-Launch"))

            Case ProjectTemplate.FilmTVProduction
                phases.AddRange(BuildPhases("Development", "Pre-Production", "Production",
                    "Post-Production", "Distribution"))

            Case ProjectTemplate.Animation
                phases.AddRange(BuildPhases("Story", "Design", "Layout",
                    "Animation", "Compositing", "Final"))

            Case ProjectTemplate.MusicAlbum
                phases.AddRange(BuildPhases("Songwriting", "Pre-Production", "Recording",
                    "Mixing", "Mastering", "Release"))

            Case ProjectTemplate.GeneralCreative
                phases.AddRange(BuildPhases("Planning", "In Progress", "Review", "Complete"))
        End Select

        Return phases
    End Function

    ''' <summary>
    ''' Returns the default departments for the given template.
    ''' </summary>
    Public Function GetDefaultDepartments(template As ProjectTemplate) As List(Of String)
        ' GeneralCreative has no Case here, so it falls to Case Else and gets no departments,
        ' unlike the other two lookups.
        Select Case template
        Case ProjectTemplate.GameDevelopment
            Return New List(Of String) _
            From {"Design", "Art", "Programming", "Audio", "QA", "Marketing"}

        Case ProjectTemplate.FilmTVProduction
            Return New List(Of String) _
            From {"Directing", "Cinematography", "Art", "Wardrobe", "VFX", "Sound", "Editing"}

        Case ProjectTemplate.Animation
            Return New List(Of String) _
            From {"Story", "Character Design", "BG Art", "Animation", "Compositing", "Audio"}

        Case ProjectTemplate.MusicAlbum
            Return New List(Of String) _
            From {"Songwriting", "Session Musicians", "Engineering", "Mixing", "Marketing"}

        Case Else
            Return New List(Of String)
    End Select
    End Function

    ''' <summary>
    ''' Returns the default budget categories for the given template.
    ''' </summary>
    Public Function GetDefaultBudgetCategories(template As ProjectTemplate) As List(Of BudgetCategory)
        Dim names() As String

        Select Case template
            Case ProjectTemplate.GameDevelopment
                names = {"Art", "Programming", "Audio", "Marketing", "QA / Testing",
                         "Tools / Licenses", "Contractor / Freelance", "Infrastructure"}

            Case ProjectTemplate.FilmTVProduction
                names = {"Talent / Cast", "Crew", "Equipment Rental", "Locations",
                         "Catering / Craft", "Post-Production (VFX)", "Music / Score",
                         "Insurance / Legal"}

            Case ProjectTemplate.Animation
                names = {"Character Design", "Background Art", "Animation", "Voice Acting",
                         "Compositing", "Sound Design", "Music", "Distribution"}

            Case ProjectTemplate.MusicAlbum
                names = {"Session Musicians", "Studio Rental", "Mixing / Mastering",
                         "Marketing / PR", "Licensing", "Music Videos",
                         "Distribution", "Merchandise"}

            ' GeneralCreative and any other unlisted value get a single "General" category, so
            ' every template yields at least one budget category.
            Case Else
                names = {"General"}
        End Select

        Dim categories As New List(Of BudgetCategory)()
        ' SortOrder follows array position: for MusicAlbum, "Session Musicians" is 0 and
        ' "Merchandise" is 7.
        For i = 0 To names.Length - 1
            categories.Add(New BudgetCategory With {
                .Name = names(i),
                .SortOrder = i
            })
        Next

        Return categories
    End Function

    ''' <summary>
    ''' Helper to build a list of Phase objects with auto-assigned colors from the palette.
    ''' </summary>
    Private Shared Function BuildPhases(ParamArray names() As String) As List(Of Phase)
        ' A palette of eight color strings, rebuilt on every call.
        Dim colors = New String() {"#CBA6F7", "#94E2D5", "#89B4FA", "#F9E2AF", "#A6E3A1",
                                    "#F38BA8", "#FAB387", "#74C7EC"}
        Dim phases As New List(Of Phase)()
        ' Colors cycle with Mod: GameDevelopment's seven phases take entries 0 through 6, and a
        ' ninth phase would wrap back to entry 0.
        For i = 0 To names.Length - 1
            phases.Add(New Phase With {
                .Name = names(i),
                .SortOrder = i,
                .Color = colors(i Mod colors.Length)
            })
        Next
        Return phases
    End Function
End Class
End Namespace
