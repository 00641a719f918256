Imports System.Globalization
Imports System.IO
Imports Valvivio.Enums

''' <summary>Utils: resources, e-mail validation, CSV export and formatting.</summary>
Public Class UtilsTests

    <Fact>
    Public Sub EnumDescriptionComesFromItsResourceAndAnUndefinedValueGivesEmpty()
        Assert.Equal(Utils.GetEnumResource("KC8A", CultureInfo.InvariantCulture), Utils.GetEnumResource(PanelType.KC8A))
        Assert.False(String.IsNullOrEmpty(Utils.GetEnumResource(PanelType.KC8A)))
        Assert.Equal(String.Empty, Utils.GetEnumResource(CType(9999, PanelType)))
        Assert.Null(Utils.GetEnumResource("NoSuchKey", CultureInfo.InvariantCulture))
    End Sub

    <Fact>
    Public Sub ResourceLookupFallsBackToDataValidation()
        Dim key = "RequiredName"
        Assert.Null(Utils.DefaultResourceManager.GetString(key, CultureInfo.InvariantCulture))
        Assert.Equal(Utils.GetDataValidationResource(key), Utils.GetResource(key, CultureInfo.InvariantCulture))
        Assert.NotNull(Utils.GetResource(key))
        Assert.Null(Utils.GetResource("NoSuchKey"))
    End Sub

    <Fact>
    Public Sub EveryAddressInACommaOrSemicolonListMustBeValid()
        Assert.True(Utils.ValidateEmailAddresses("a@b.com,c.d@e.org"))
        Assert.True(Utils.ValidateEmailAddresses("a@b.com; c@d.net"))
        Assert.False(Utils.ValidateEmailAddresses("a@b.com,not-an-address"))
    End Sub

    <Fact>
    Public Sub TablesAreWrittenAsQuotedCsv()
        Dim table As New DataTable
        table.Columns.Add("Name")
        table.Columns.Add("Count", GetType(Integer))
        table.Rows.Add("She said ""hi""", 5)
        table.Rows.Add(DBNull.Value, 1)
        Dim writer As New StringWriter

        Utils.WriteDataTable(table, writer, True)

        Dim expected = String.Join(Environment.NewLine, """Name"",""Count""", """She said """"hi"""""",""5""", """"",""1""") & Environment.NewLine
        Assert.Equal(expected, writer.ToString)
    End Sub

    <Fact>
    Public Sub MacAddressesGetAColonEveryTwoCharacters()
        Assert.Equal("00:1A:2B:3C:4D:5E", Utils.FormatMAC("001A2B3C4D5E"))
        Assert.Equal("00:12:A", Utils.FormatMAC("0012A"))
    End Sub

    <Fact>
    Public Sub EnumTableHoldsEachValueWithItsDescription()
        Dim table = Utils.EnumToDataTable(GetType(ActiveType))
        Assert.Equal(3, table.Rows.Count)
        Assert.Equal(CInt(ActiveType.InactiveOnly), table.Rows(2)("Value"))
        Assert.Equal(Utils.GetEnumResource(ActiveType.InactiveOnly), table.Rows(2)("Description"))
    End Sub

End Class
