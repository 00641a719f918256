' Wraps a single Boolean availability flag as its own object.
Namespace Jalvaro.DataTransferObjects
    Class AvailabilityDTO
        Property availability As Boolean
    End Class
End Namespace
