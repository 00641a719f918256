' Describes a lift: name, floor layout reusing FloorDTO, maximum persons, x/y position, car and
' building.
Namespace Jalvaro.DataTransferObjects
    Class LiftDTO
        Property name As String
        Property layout As List(Of FloorDTO)
        Property maximalPersons As Integer
        Property x As Integer
        Property y As Integer
        Property car As CarDTO
        Property building As BuildingDTO
    End Class
End Namespace
