Imports Phantom_Planner.Services
Imports Xunit

Public Class LicenseServiceTests

    <Fact>
    Public Async Function ActivationIsRefusedAndTheComputerStaysUnlicensed() As Task
        ' Each test builds its own LicenseService inside Using, so it is disposed when the test
        ' ends.
        Using license As New LicenseService(116, "phantom-planner", "Phantom Planner", "Budget, People, Assets and Notes")
            Await license.StartupCheckAsync()

            ' Any key at all is expected to be refused, and the refusal comes back in the result
            ' message rather than as an exception.
            Dim result = Await license.ActivateAsync("ANY-KEY-AT-ALL")

            ' Both the service flag and its Status object must stay unlicensed after the refusal.
            Assert.False(license.IsLicensed)
            Assert.False(license.Status.IsLicensed)
            Assert.Contains("could not be activated", result.Message)
        End Using
    End Function
End Class
