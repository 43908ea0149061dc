Imports Pixonix.Licensing

Namespace Services
    ''' <summary>
    ''' Keeps this computer's licence status for the shell and the licence dialog, and hands each
    ''' check, activation and deactivation to the licensing client. StatusChanged is raised on the
    ''' thread that made the call, once the client has answered and the status differs.
    ''' </summary>
    Public Class LicenseService
        Implements IDisposable

        Private ReadOnly _client As LicenseClient
        Private _status As LicenseStatus

        Public Sub New(productId As Integer, productSlug As String, productName As String, lockedFeatures As String)
            _client = New LicenseClient(productId, productSlug)
            _status = _client.Status
            Me.ProductName = productName
            Me.LockedFeatures = lockedFeatures
        End Sub

        Public ReadOnly Property ProductName As String

        ''' <summary>The features that need a licence, as one phrase for messages.</summary>
        Public ReadOnly Property LockedFeatures As String

        Public ReadOnly Property Status As LicenseStatus
            Get
                Return _status
            End Get
        End Property

        Public ReadOnly Property IsLicensed As Boolean
            Get
                Return _status.IsLicensed
            End Get
        End Property

        Public Event StatusChanged As EventHandler

        Public Async Function StartupCheckAsync() As Task
            Await ValidateAsync()
        End Function

        Public Function ActivateAsync(key As String) As Task(Of LicenseResult)
            Return RunAsync(_client.ActivateAsync(key))
        End Function

        Public Function DeactivateAsync() As Task(Of LicenseResult)
            Return RunAsync(_client.DeactivateAsync())
        End Function

        Public Function ValidateAsync() As Task(Of LicenseResult)
            Return RunAsync(_client.ValidateAsync())
        End Function

        Private Async Function RunAsync(pending As Task(Of LicenseResult)) As Task(Of LicenseResult)
            Dim result = Await pending
            Dim previous = _status
            _status = result.Status
            If previous.IsLicensed <> _status.IsLicensed OrElse previous.State <> _status.State Then
                RaiseEvent StatusChanged(Me, EventArgs.Empty)
            End If
            Return result
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _client.Dispose()
        End Sub
    End Class
End Namespace
