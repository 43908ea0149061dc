' Declares the report exports. Each takes a project and a destination file path and writes PDF,
' CSV or JSON. Tasks and budget come in both CSV and PDF forms.
Imports Phantom_Planner.Models

Namespace Services.Interfaces
Public Interface IReportService

    Sub ExportProjectSummaryPdf(project As Project, filePath As String)
    Sub ExportTaskReportCsv(project As Project, filePath As String)
    Sub ExportTaskReportPdf(project As Project, filePath As String)
    Sub ExportBudgetReportCsv(project As Project, filePath As String)
    Sub ExportBudgetReportPdf(project As Project, filePath As String)
    Sub ExportPeopleReportCsv(project As Project, filePath As String)
    Sub ExportAssetManifestCsv(project As Project, filePath As String)
    Sub ExportAssetManifestJson(project As Project, filePath As String)

End Interface
End Namespace
