Imports Valvivio.Enums

''' <summary>
''' There is no database here, so no licence is loaded or registered: the gates must refuse.
''' </summary>
Public Class LicensingTests

    <Fact>
    Public Sub LicenceGatesRefuseWhenNothingIsRegistered()
        Assert.False(SoftwareRegistration.IsLicensedFor(LicenseType.FullSQL))
        Assert.False(SoftwareRegistration.IsLicensedFor(CType(999, LicenseType)))
        Assert.False(SoftwareRegistration.IsLicensedFor("Enterprise"))
        Assert.False(SoftwareRegistration.IsLicensedFor("NoSuchModule"))
    End Sub

    <Fact>
    Public Sub TrialIsOverThirtyDaysAfterTheUnregisteredBasicLicenceWasCreated()
        Assert.True(SoftwareRegistration.TrialPeriodExpired)

        Dim table As New DataTable("License")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("LicenseType", GetType(Integer))
        table.Columns.Add("IsRegistered", GetType(Boolean))
        table.Columns.Add("LicenseValue", GetType(String))
        table.Columns.Add("DateCreated", GetType(DateTime))
        Dim row = table.Rows.Add(Guid.NewGuid(), LicenseType.Basic, False, "", DateTime.UtcNow.AddDays(-40))
        SoftwareRegistration.Licenses.Add(New License(row))

        Assert.False(SoftwareRegistration.IsLicensedFor(LicenseType.Basic))
        Assert.Equal(0, SoftwareRegistration.TrialTimeLeft)
        Assert.True(SoftwareRegistration.TrialPeriodExpired)
    End Sub

End Class
