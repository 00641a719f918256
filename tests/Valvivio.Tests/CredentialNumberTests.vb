Imports Valvivio.Enums

''' <summary>The checks a credential's number and batch pass as the person page enters them.</summary>
Public Class CredentialNumberTests

    ''' <summary>A card format read from its row; only the facility code length matters here.</summary>
    Private Shared Function Format(facilityCodeLength As Integer) As CardFormat
        Dim table As New DataTable
        For Each column In "Type Length CardNumberLength FacilityCodeLength IssueCodeLength CardNumberLocation FacilityCodeLocation IssueCodeLocation NumWiegandEvenBits NumWiegandOddBits CardFormatFlags FacilityCodeLeadPadding CardNumberLeadPadding IssueCodeLeadPadding FacilityCodeTrailPadding CardNumberTrailPadding IssueCodeTrailPadding Valvivio_Enum".Split
            table.Columns.Add(column, GetType(Integer)).DefaultValue = 0
        Next
        For Each column In {"Name", "AccessControlTrackNumber", "FacilityCode"}
            table.Columns.Add(column)
        Next
        Dim row = table.Rows.Add()
        row("CardNumberLength") = 5
        row("FacilityCodeLength") = facilityCodeLength
        Return New CardFormat(row)
    End Function

    Private Shared Function Check(type As CredentialType, cardFormat As CardFormat, batch As String, number As String, ByRef err As String) As List(Of ComponentModel.DataAnnotations.ValidationException)
        Return Credential.ValidateCardNumber(type, cardFormat, batch, number, err, Nothing)
    End Function

    <Fact>
    Public Sub ANumberWithItsBatchPassesAndIsJoinedForTheCredential()
        Dim err As String = Nothing, formatted As String = Nothing
        Assert.Empty(Credential.ValidateCardNumber(CredentialType.Valvivio, Format(3), " 12 ", "45 ", err, formatted))
        Assert.Equal(".12-45", formatted)
    End Sub

    <Fact>
    Public Sub ANumberIsRequiredAndMustReadAsANumberOfItsType()
        Dim err As String = Nothing
        Dim errors = Check(CredentialType.MobileBLE, Nothing, "", " ", err)
        Assert.Equal("RequiredNumber", err)
        Assert.Equal(Utils.GetDataValidationResource("RequiredNumber"), Assert.Single(errors).Message)
        Assert.Empty(Check(CredentialType.MobileBLE, Nothing, "", "key-4A", err))

        err = Nothing
        Assert.Single(Check(CredentialType.Valvivio, Format(3), "", "4A", err))
        Assert.Equal("RequiredNumber", err)
        Assert.Empty(Check(CredentialType.LargeCardHex, Format(3), "", "4A", err))
    End Sub

    <Fact>
    Public Sub ABatchNeedsAFormatWithAFacilityCode()
        Dim err As String = Nothing
        Assert.Single(Check(CredentialType.Valvivio, Format(0), "12", "45", err))
        Assert.Equal("FormatDoesNotSupportBatchNumbers", err)
        Assert.Empty(Check(CredentialType.Valvivio, Format(0), "", "45", err))
    End Sub

End Class
