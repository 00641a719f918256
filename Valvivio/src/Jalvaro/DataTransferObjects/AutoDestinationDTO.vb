' Pairs a start floor and zone with a destination floor and zone.
Namespace Jalvaro.DataTransferObjects
    Class AutoDestinationDTO
        Property destinationFloor As Integer
        Property destinationZone As String
        Property startFloor As Integer
        Property startZone As String
    End Class
End Namespace
