' Reports a version, protocol number, capability names and the site description.
Namespace Jalvaro.DataTransferObjects
    Class InfoDTO
        Property version As String
        Property protocol As Integer
        Property capabilities As List(Of String)
        Property site As SiteDTO
    End Class
End Namespace
