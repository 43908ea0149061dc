' Searches a project's tasks, people, assets, notes and milestones for a case-insensitive
' substring. Each hit becomes a SearchResult carrying the entity kind, its Id, display text and an
' icon. Search lowercases the query once and Matches lowercases each field, so both sides use
' invariant casing. Results are grouped by entity kind in a fixed order, with no ranking.
Imports Phantom_Planner.Models

Namespace Helpers
    ''' <summary>
    ''' Represents a single search result.
    ''' </summary>
    Public Class SearchResult
        Public Property EntityType As SearchEntityType
        Public Property Id As Guid
        Public Property Title As String = String.Empty
        Public Property Subtitle As String = String.Empty
        Public Property Icon As String = String.Empty
    End Class

    ''' <summary>
    ''' Performs cross-entity search across all entity types.
    ''' </summary>
    Public Class SearchHelper
        Public Shared Function Search(query As String, project As Project) As List(Of SearchResult)
            Dim results As New List(Of SearchResult)

            ' A blank query returns an empty list instead of matching everything; a non-blank
            ' query is not trimmed, so any surrounding spaces must match too.
            If String.IsNullOrWhiteSpace(query) OrElse project Is Nothing Then
                Return results
            End If

            Dim lower = query.ToLowerInvariant()

            ' Tasks
            For Each t In project.Tasks
                If Matches(t.Title, lower) OrElse Matches(t.Description, lower) Then
                    results.Add(New SearchResult With {
                        .EntityType = SearchEntityType.Task,
                        .Id = t.Id,
                        .Title = t.Title,
                        .Subtitle = $"{t.Status} — {t.Priority}",
                        .Icon = "📋"
                    })
                End If
            Next

            ' People
            For Each p In project.People
                ' Matching runs on the joined name, so a query spanning both parts, such as "ann
                ' lee" for Ann Lee, still hits; the title is trimmed so a missing last name leaves
                ' no trailing space.
                Dim fullName = $"{p.FirstName} {p.LastName}"
                If Matches(fullName, lower) OrElse Matches(p.Role, lower) Then
                    results.Add(New SearchResult With {
                        .EntityType = SearchEntityType.Person,
                        .Id = p.Id,
                        .Title = fullName.Trim(),
                        .Subtitle = p.Role,
                        .Icon = "👤"
                    })
                End If
            Next

            ' Assets
            For Each a In project.Assets
                If Matches(a.Name, lower) OrElse Matches(a.Description, lower) Then
                    results.Add(New SearchResult With {
                        .EntityType = SearchEntityType.Asset,
                        .Id = a.Id,
                        .Title = a.Name,
                        .Subtitle = a.AssetType.ToString(),
                        .Icon = "📁"
                    })
                End If
            Next

            ' Notes
            For Each n In project.Notes
                If Matches(n.Title, lower) OrElse Matches(n.Content, lower) Then
                    results.Add(New SearchResult With {
                        .EntityType = SearchEntityType.Note,
                        .Id = n.Id,
                        .Title = n.Title,
                        .Subtitle = If(n.Content IsNot Nothing AndAlso n.Content.Length > 60, n.Content.Substring(0, 60) & "…", n.Content),
                        .Icon = "📝"
                    })
                End If
            Next

            ' Milestones
            For Each m In project.Milestones
                ' Milestones match on name only, and the date subtitle uses the current culture's
                ' month abbreviation.
                If Matches(m.Name, lower) Then
                    results.Add(New SearchResult With {
                        .EntityType = SearchEntityType.Milestone,
                        .Id = m.Id,
                        .Title = m.Name,
                        .Subtitle = m.TargetDate.ToString("MMM dd, yyyy"),
                        .Icon = "◆"
                    })
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' A null field never matches, so an entity with missing text is skipped for that field
        ''' instead of throwing.
        ''' </summary>
        Private Shared Function Matches(text As String, lower As String) As Boolean
            Return text IsNot Nothing AndAlso text.ToLowerInvariant().Contains(lower)
        End Function
    End Class
End Namespace
