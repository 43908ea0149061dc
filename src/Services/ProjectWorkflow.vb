' Shared helpers run the save and open flows by driving an IProjectService, asking the user
' through IDialogService and recording recent projects in ISettingsService. Open first calls
' ConfirmReplacement, which calls Save when the user answers Yes, so pending changes are saved or
' dropped before LoadProject runs. Save and Open catch any exception, report it in a message and
' return False.
Imports System.Windows
Imports Phantom_Planner.Services.Interfaces

Namespace Services
    Public NotInheritable Class ProjectWorkflow
        ''' <summary>
        ''' The private constructor and NotInheritable keep the class from being instantiated, so
        ''' callers use only its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function ConfirmReplacement(projectService As IProjectService, dialogs As IDialogService, settings As ISettingsService) As Boolean
            If Not projectService.HasUnsavedChanges Then Return True

            ' Yes proceeds only if the save succeeds, No drops the changes, and any other answer,
            ' such as Cancel, returns False so the caller stops.
            Select Case dialogs.ConfirmSaveChanges()
                Case MessageBoxResult.Yes
                    Return Save(projectService, dialogs, settings)
                Case MessageBoxResult.No
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Shared Function Save(projectService As IProjectService, dialogs As IDialogService, settings As ISettingsService, Optional saveAs As Boolean = False) As Boolean
            If Not projectService.IsProjectLoaded Then Return False

            Try
                ' A project with no stored path goes through the Save As dialog, so a project that
                ' was never saved asks for a location.
                If saveAs OrElse String.IsNullOrWhiteSpace(projectService.CurrentFilePath) Then
                    Dim filePath = dialogs.ShowSaveFileDialog("Phantom Project (*.phantom)|*.phantom", projectService.CurrentProject.Name)
                    ' An empty or whitespace path from the dialog counts as the user cancelling.
                    If String.IsNullOrWhiteSpace(filePath) Then Return False
                    projectService.SaveProjectAs(filePath)
                Else
                    projectService.SaveProject()
                End If

                settings.AddRecentProject(projectService.CurrentFilePath, projectService.CurrentProject.Name)
                settings.SaveSettings()
                ' Success is judged by the service's unsaved-changes flag, not only by the absence
                ' of an exception.
                Return Not projectService.HasUnsavedChanges
            Catch ex As System.Exception
                dialogs.ShowMessage("Save Failed", $"The project could not be saved.{Environment.NewLine}{ex.Message}")
                Return False
            End Try
        End Function

        Public Shared Function Open(projectService As IProjectService,
                                     dialogs As IDialogService,
                                     settings As ISettingsService,
                                     filePath As String) As Boolean
            If Not ConfirmReplacement(projectService, dialogs, settings) Then Return False

            Try
                projectService.LoadProject(filePath)

                ' This check runs only after LoadProject returns without an exception.
                If projectService.IsRecoveryAvailable Then
                    If dialogs.ShowConfirmation("Recover Auto-Save", "A newer recovery copy was found. Recover your unsaved changes?") Then
                        projectService.RecoverFromAutoSave()
                    Else
                        projectService.DiscardAutoSave()
                    End If
                End If

                settings.AddRecentProject(filePath, projectService.CurrentProject.Name)
                settings.SaveSettings()
                Return True
            Catch ex As System.Exception
                dialogs.ShowMessage("Open Failed", $"The project could not be opened.{Environment.NewLine}{ex.Message}")
                Return False
            End Try
        End Function
    End Class
End Namespace
