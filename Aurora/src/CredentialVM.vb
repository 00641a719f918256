''' <summary>
''' One row of a credential search with its owner (CredentialSearchCriteria's
''' CredentialAndOwnerInfo result), as the bulk credential pages list and select it.
''' </summary>
Public Class CredentialVM

    Public Sub New(ByVal row As DataRow)
        CredentialID = CType(row("ID"), Guid)
        OwnerID = CType(row("Owner_ID"), Guid)
        CardNumber = If(IsDBNull(row("Card_Number")), Nothing, CStr(row("Card_Number")))
        IsActive = Not IsDBNull(row("Card_Active")) AndAlso CBool(row("Card_Active"))
        CredentialType = CType(row("Card_Type"), Enums.CredentialType)
        OwnerName = If(IsDBNull(row("Owner_Name")), Nothing, CStr(row("Owner_Name")))
    End Sub

    Public ReadOnly Property CredentialID As Guid

    Public ReadOnly Property OwnerID As Guid

    Public ReadOnly Property OwnerName As String

    Public ReadOnly Property CardNumber As String

    Public ReadOnly Property IsActive As Boolean

    Public ReadOnly Property CredentialType As Enums.CredentialType

    ''' <summary>The place of the credential in a bulk print run.</summary>
    Public Property OrderNumber As Integer

End Class
