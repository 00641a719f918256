Namespace Jalvaro.DataTransferObjects
    Class BuildingDTO
        Property id As Integer
        Property name As String
    End Class
End Namespace
