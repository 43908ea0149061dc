Imports System.Windows
Imports System.Windows.Controls
Imports Pixonix.Licensing
Imports Phantom_Planner.Services

Namespace Views.Dialogs

    ''' <summary>
    ''' The in-app "manage my licence" screen (help item 11.5).
    ''' Warm, human member-area framing - we say "licence", never
    ''' "subscription". When they're not licensed it shows the activate
    ''' form; when they are, it shows what's on the key, how many seats are
    ''' used, and how long it keeps working offline.
    ''' </summary>
    Partial Public Class LicenseDialog
        Inherits Window

        Private ReadOnly _license As LicenseService

        Public Sub New(license As LicenseService)
            InitializeComponent()
            _license = license
            TitleText.Text = $"{license.ProductName} Licence"
            RefreshView(_license.Status.Message)
        End Sub

        ''' <summary>Repaint the dialog from the current licence status.</summary>
        Private Sub RefreshView(message As String)
            Dim status = _license.Status

            Dim isLicensed = status.IsLicensed
            Dim pastGrace = status.State = LicenseState.PastGrace

            ' Activate form shows only when we are not licensed and not past
            ' grace. Key details show when licensed or when past grace (for
            ' reference); past grace also shows a retry button.
            ActivatePanel.Visibility = If(isLicensed OrElse pastGrace, Visibility.Collapsed, Visibility.Visible)
            DetailsPanel.Visibility = If(isLicensed OrElse pastGrace, Visibility.Visible, Visibility.Collapsed)
            ActivateButton.Visibility = ActivatePanel.Visibility
            ' Past grace keeps the details panel visible but offers Retry, not Deactivate.
            DeactivateButton.Visibility = If(isLicensed, Visibility.Visible, Visibility.Collapsed)
            RetryButton.Visibility = If(pastGrace, Visibility.Visible, Visibility.Collapsed)

            IntroText.Text = If(isLicensed,
                $"This computer is licensed. {_license.LockedFeatures} are unlocked.",
                $"{_license.LockedFeatures} need a licence. Enter the key from your Larkspur Apps order.")

            KeyText.Text = status.MaskedKey

            Dim details As New List(Of String)
            If Not String.IsNullOrEmpty(status.Tier) Then details.Add(status.Tier)
            If status.SeatsTotal > 0 Then details.Add($"{status.SeatsUsed} of {status.SeatsTotal} computers")
            ' The expiry is shown in the user's local time.
            If status.ExpiresAt.HasValue Then details.Add($"Works offline until {status.ExpiresAt.Value.LocalDateTime:d MMM yyyy}")
            ' For example, a tier of "Pro" with 2 of 3 seats shows "Pro · 2 of 3 computers". The
            ' text is empty when no field is set.
            DetailsText.Text = String.Join(" · ", details)

            StatusText.Text = message
        End Sub

        Private Sub SetBusy(busy As Boolean)
            ActivateButton.IsEnabled = Not busy
            DeactivateButton.IsEnabled = Not busy
            RetryButton.IsEnabled = Not busy
            KeyBox.IsEnabled = Not busy
            If busy Then StatusText.Text = "Contacting larkspurapps.example…"
        End Sub

        Private Async Function RunAsync(action As Func(Of Task(Of LicenseResult))) As Task
            SetBusy(True)
            Try
                Dim result = Await action()
                RefreshView(result.Message)
            Catch ex As Exception
                ' Any failure is shown in the status line, and the panels are still repainted from
                ' the current status.
                RefreshView($"Something went wrong: {ex.Message}")
            Finally
                ' This runs after RefreshView and leaves StatusText alone, so the result message
                ' stays on screen when the buttons come back.
                SetBusy(False)
            End Try
        End Function

        Private Async Sub ActivateButton_Click(sender As Object, e As RoutedEventArgs)
            ' A blank or whitespace-only key is refused here, before any service call.
            If String.IsNullOrWhiteSpace(KeyBox.Text) Then
                StatusText.Text = "Enter your licence key."
                Return
            End If
            Await RunAsync(Function() _license.ActivateAsync(KeyBox.Text))
            ' The key is cleared only when activation succeeded; after a failure it stays in the
            ' box so the user can correct it.
            If _license.IsLicensed Then KeyBox.Clear()
        End Sub

        Private Async Sub DeactivateButton_Click(sender As Object, e As RoutedEventArgs)
            Dim confirm = New ConfirmDeleteDialog(
                "Deactivate this computer?",
                $"This frees the seat so the key can be used on another computer. {_license.LockedFeatures} will be locked here.",
                "Deactivate", True) With {.Owner = Me}
            If Not confirm.ShowDialog() Then Return
            Await RunAsync(Function() _license.DeactivateAsync())
        End Sub

        Private Async Sub RetryButton_Click(sender As Object, e As RoutedEventArgs)
            Await RunAsync(Function() _license.ValidateAsync())
        End Sub

        Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
            ' Setting DialogResult closes the dialog, and the caller sees whether this computer
            ' ends up licensed rather than which button was pressed.
            DialogResult = _license.IsLicensed
        End Sub
    End Class
End Namespace
