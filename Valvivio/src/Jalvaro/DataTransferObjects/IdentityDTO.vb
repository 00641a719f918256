' Holds one identity: its type, an id and a text id.
Namespace Jalvaro.DataTransferObjects
    Class IdentityDTO
        ''' <summary>
        ''' Newtonsoft reads and writes type as its enum member name.
        ''' </summary>
        <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Property type As Enums.IdentityType
        Property id As String
        Property textId As String
    End Class
End Namespace
