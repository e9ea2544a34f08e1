Imports SmarTeam.Std.Foundation

' PMS's licence check asks the licence manager, whose stand-in always refuses.
Public Class LicenceTests

    <Fact>
    Public Sub IsItOKRefusesWithLicenceNotAvailable()
        Dim Refusal As Exception = Assert.Throws(Of Exception)(Function() LicenseModule.IsItOK(SessionUtility.SmSession, "admin"))
        Assert.Equal("License Error : License not available. : 1008", Refusal.Message)
    End Sub

End Class
