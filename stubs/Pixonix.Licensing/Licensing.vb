' STAND-IN for the maker's licensing library Pixonix.Licensing and its licence server, neither of
' which can be had. Only the members that Phantom Planner calls are here. Its server always
' refuses: every call completes at once, opens no connection and leaves this computer unlicensed.
' No key, setting, date or file makes it licensed.

Namespace Pixonix.Licensing

    ''' <summary>Where this computer stands with its licence.</summary>
    Public Enum LicenseState
        Unlicensed
        PastGrace
    End Enum

    ''' <summary>The licence status of this computer.</summary>
    Public Class LicenseStatus
        Public Property State As LicenseState = LicenseState.Unlicensed
        Public Property Message As String = String.Empty
        Public Property MaskedKey As String = String.Empty
        Public Property Tier As String = String.Empty
        Public Property SeatsUsed As Integer
        Public Property SeatsTotal As Integer
        Public Property ExpiresAt As DateTimeOffset?

        Public ReadOnly Property IsLicensed As Boolean
            Get
                Return False
            End Get
        End Property
    End Class

    ''' <summary>The answer to one call on the licence server.</summary>
    Public Class LicenseResult
        Public Property Message As String = String.Empty
        Public Property Status As LicenseStatus
    End Class

    ''' <summary>
    ''' The client of the licence server. In this stand-in the server refuses every call.
    ''' </summary>
    Public Class LicenseClient
        Implements IDisposable

        Private ReadOnly _productSlug As String

        Public Sub New(productId As Integer, productSlug As String)
            _productSlug = productSlug
            Status = Unlicensed($"This computer is not licensed for {productSlug}.")
        End Sub

        Public ReadOnly Property Status As LicenseStatus

        Public Function ActivateAsync(key As String) As Task(Of LicenseResult)
            Return Refuse("The licence could not be activated: no licence server is available, so this computer stays unlicensed.")
        End Function

        Public Function DeactivateAsync() As Task(Of LicenseResult)
            Return Refuse("This computer has no licence to deactivate.")
        End Function

        Public Function ValidateAsync() As Task(Of LicenseResult)
            Return Refuse($"No licence server is available, so {_productSlug} is not licensed on this computer.")
        End Function

        Private Function Refuse(message As String) As Task(Of LicenseResult)
            Return Task.FromResult(New LicenseResult With {.Message = message, .Status = Unlicensed(message)})
        End Function

        Private Shared Function Unlicensed(message As String) As LicenseStatus
            Return New LicenseStatus With {.State = LicenseState.Unlicensed, .Message = message}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
