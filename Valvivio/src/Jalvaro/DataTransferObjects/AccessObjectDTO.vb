' Describes an access object: one id or a list of ids, type, zone fields, floor, x/y position and
' linked cars.
Namespace Jalvaro.DataTransferObjects
    Class AccessObjectDTO
        Property id As String
        Property ids As List(Of String)
        Property type As String
        Property zoneNumberFrom As String
        Property zoneFrom As String
        Property floor As Integer
        Property x As Integer
        Property y As Integer
        Property cars As List(Of CarDTO)
    End Class
End Namespace
