' Holds access options: auto destination routes, a walk time multiplier and car space.
Namespace Jalvaro.DataTransferObjects
    Class OptionsDTO
        Property autoDestination As List(Of AutoDestinationDTO)
        Property walkTimeMultiplier As Integer
        Property carSpace As Integer
    End Class
End Namespace
