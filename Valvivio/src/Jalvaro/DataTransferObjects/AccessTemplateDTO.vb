' A named template with the same rights, options and validity objects as AccessDTO.
Namespace Jalvaro.DataTransferObjects
    Class AccessTemplateDTO
        Property name As String
        Property access As AccessRightsDTO
        Property options As OptionsDTO
        Property validity As ValidityDTO
    End Class
End Namespace
