' Holds a user's family name, first name and department.
Namespace Jalvaro.DataTransferObjects
    Class UserDataDTO
        Property familyName As String
        Property firstName As String
        Property department As String
    End Class
End Namespace
