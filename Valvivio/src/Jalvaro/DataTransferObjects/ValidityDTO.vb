' Holds a start date, an expiry date and a list of times.
Namespace Jalvaro.DataTransferObjects
    Class ValidityDTO
        Property start As Date
        Property expire As Date
        Property times As List(Of DateTime)
    End Class
End Namespace
