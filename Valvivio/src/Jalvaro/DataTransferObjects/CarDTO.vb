' Identifies a car by building, group and car numbers, with a description.
Namespace Jalvaro.DataTransferObjects
    Class CarDTO
        Property building As Integer
        Property group As Integer
        Property car As Integer
        Property description As String
    End Class
End Namespace
