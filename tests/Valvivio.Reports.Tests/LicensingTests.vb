Imports System.Reflection
Imports System.Runtime.Serialization
Imports Valvivio.Enums

''' <summary>
''' The licence gates refuse while no licence is registered. There is no database here (and the
''' data layer cannot open SQL Server under Mono), so each test hands SoftwareRegistration the
''' licence list it would have loaded: unregistered licences only.
''' </summary>
Public Class LicensingTests

    Private Shared Sub LoadLicenses(ParamArray licenses As License())
        Dim list = CType(FormatterServices.GetUninitializedObject(GetType(LicenseList)), LicenseList)
        GetType(HelperClasses.MTObservableCollection(Of License)).GetConstructor(Type.EmptyTypes).Invoke(list, Nothing)
        For Each l In licenses
            list.Add(l)
        Next
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Static
        GetType(SoftwareRegistration).GetField("_licenses", flags).SetValue(Nothing, list)
        GetType(SoftwareRegistration).GetField("_basic", flags).SetValue(Nothing, Nothing)
    End Sub

    Private Shared Function UnregisteredLicense(type As LicenseType, createdDaysAgo As Integer) As License
        Dim table As New DataTable("License")
        table.Columns.Add("ID", GetType(Guid))
        table.Columns.Add("LicenseType", GetType(Integer))
        table.Columns.Add("IsRegistered", GetType(Boolean))
        table.Columns.Add("LicenseValue", GetType(String))
        table.Columns.Add("DateCreated", GetType(DateTime))
        Return New License(table.Rows.Add(Guid.NewGuid(), type, False, "", DateTime.UtcNow.AddDays(-createdDaysAgo)))
    End Function

    <Fact>
    Public Sub GatesRefuseUnregisteredLicences()
        LoadLicenses(UnregisteredLicense(LicenseType.Basic, 1), UnregisteredLicense(LicenseType.FullSQL, 1))

        Assert.False(SoftwareRegistration.IsLicensedFor(LicenseType.FullSQL))
        Assert.False(SoftwareRegistration.IsLicensedFor("FullSQL"))
        Assert.False(SoftwareRegistration.IsLicensedFor("NoSuchModule"))
        Assert.False(SoftwareRegistration.IsLicensedFor(CType(999, LicenseType)))
        Assert.False(SoftwareRegistration.BasicSoftwareIsRegistered)
    End Sub

    <Fact>
    Public Sub TrialIsOverThirtyDaysAfterTheBasicLicenceWasCreated()
        LoadLicenses(UnregisteredLicense(LicenseType.Basic, 40))

        Assert.Equal(0, SoftwareRegistration.TrialTimeLeft)
        Assert.True(SoftwareRegistration.TrialPeriodExpired)
    End Sub

End Class
