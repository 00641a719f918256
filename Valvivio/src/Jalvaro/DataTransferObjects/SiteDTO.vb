Namespace Jalvaro.DataTransferObjects
    Class SiteDTO
        Property id As Integer
        Property name As String
    End Class
End Namespace
