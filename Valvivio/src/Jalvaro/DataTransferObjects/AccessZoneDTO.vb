' Defines FloorDTO, a floor number with its zone, and AccessZoneDTO, a numbered zone per building
' listing its floors.
Namespace Jalvaro.DataTransferObjects
    Class FloorDTO
        Property floor As Integer
        Property zone As String
    End Class

    Class AccessZoneDTO
        Property zoneName As String
        Property number As Integer
        Property building As Integer
        Property floors As List(Of FloorDTO)
    End Class
End Namespace
