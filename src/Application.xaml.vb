' Routes exceptions that escape the rest of the program to a log file in the user's roaming
' application-data folder. Exceptions raised on the UI dispatcher also produce a modal error
' dialog. Startup attaches both handlers. Dispatcher exceptions are logged, shown and then marked
' handled so the application keeps running, while exceptions reported by the AppDomain are only
' logged. Logging and the dialog each swallow their own failures, so a failing disk or window
' cannot raise a fresh exception from inside a handler.
Imports System.Windows
Imports System.Windows.Threading
Imports System.IO
Imports Phantom_Planner.Views.Dialogs

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Resolves per user to a PhantomPlanner folder under the roaming application-data path, and
    ''' every entry is appended to this one file.
    ''' </summary>
    Private Shared ReadOnly ErrorLogPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "PhantomPlanner", "error.log")

    ''' <summary>
    ''' Both handlers are attached at startup so exceptions during the first window's creation are
    ''' caught too. Before any window exists, bound text boxes stop being rewritten from their
    ''' source while typing, so "12." stays as typed and a decimal amount can be entered.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        FrameworkCompatibilityPreferences.KeepTextBoxDisplaySynchronizedWithTextProperty = False
        AddHandler Me.DispatcherUnhandledException, AddressOf OnDispatcherUnhandledException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
    End Sub

    Private Sub OnDispatcherUnhandledException(ByVal sender As Object,
                                                ByVal e As DispatcherUnhandledExceptionEventArgs)
        LogError(e.Exception)
        ShowErrorDialog(e.Exception)
        ' Marking the exception handled stops WPF from shutting the application down once the
        ' dialog closes.
        e.Handled = True
    End Sub

    Private Sub OnUnhandledException(ByVal sender As Object,
                                     ByVal e As UnhandledExceptionEventArgs)
        ' ExceptionObject is typed Object and need not be an Exception, and such objects are
        ' dropped unlogged. No dialog is attempted here because this event can be raised on
        ' threads other than the UI thread.
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            LogError(ex)
        End If
    End Sub

    Private Shared Sub LogError(ByVal ex As Exception)
        Try
            Dim dir As String = Path.GetDirectoryName(ErrorLogPath)
            ' The folder only needs creating on first use, and AppendAllText creates the file
            ' itself when it is absent.
            If Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If

            ' Each entry is one timestamped line with the exception type name and message, then
            ' the stack trace and a blank line separating it from the next entry.
            Dim entry As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {ex.GetType().Name}: {ex.Message}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}{Environment.NewLine}"
            File.AppendAllText(ErrorLogPath, entry)
        Catch
            ' Silently ignore logging failures
        End Try
    End Sub

    Private Shared Sub ShowErrorDialog(ByVal ex As Exception)
        Try
            Dim errorMsg As String = "An unexpected error occurred."

            ' Only the prefix of the message depends on the exception type, and anything other
            ' than these two types gets the generic wording.
            If TypeOf ex Is IOException Then
                errorMsg = $"Could not access file: {ex.Message}"
            ElseIf TypeOf ex Is UnauthorizedAccessException Then
                errorMsg = $"Access denied: {ex.Message}"
            Else
                errorMsg = $"An error occurred: {ex.Message}"
            End If

            Dim dialog As New ConfirmDeleteDialog("Error", errorMsg, "OK", False)
            ' MainWindow is Nothing if the failure happens before the first window is assigned,
            ' and the dialog then opens without an owner.
            Dim ownerWindow As Window = Application.Current.MainWindow
            If ownerWindow IsNot Nothing Then
                dialog.Owner = ownerWindow
            End If
            dialog.ShowDialog()
        Catch
            ' Silently ignore dialog failures
        End Try
    End Sub
End Class
