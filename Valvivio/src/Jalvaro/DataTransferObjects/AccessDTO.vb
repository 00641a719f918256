' Bundles one access record from user details, template names, rights, options, validity and a
' list of identities.
Namespace Jalvaro.DataTransferObjects
    Class AccessDTO
        Property userData As UserDataDTO
        Property template As List(Of String)
        Property access As AccessRightsDTO
        Property options As OptionsDTO
        Property validity As ValidityDTO
        Property identity As List(Of IdentityDTO)
    End Class
End Namespace
