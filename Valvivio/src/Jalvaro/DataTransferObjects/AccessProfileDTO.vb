' Pairs a profile name with the list of zones it covers.
Namespace Jalvaro.DataTransferObjects
    Friend Class AccessProfileDTO
        Property Name As String
        Property Zones As List(Of String)
    End Class
End Namespace
