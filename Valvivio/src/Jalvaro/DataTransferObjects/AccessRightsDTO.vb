' Holds access rights as three string lists: profiles, zones and objects.
Namespace Jalvaro.DataTransferObjects
    Class AccessRightsDTO
        Property profiles As List(Of String)
        Property zones As List(Of String)
        Property objects As List(Of String)
    End Class
End Namespace
