''' <summary>
''' The current principal's roles as properties that XAML binds to through
''' ApplicationSettings.Permissions. Each read asks the principal again.
''' </summary>
Public Class PrincipalPermissions

    Public ReadOnly Property HasPermission_CreateOptionalField As Boolean
        Get
            Return Threading.Thread.CurrentPrincipal.IsInRole("Add-OptionalFields")
        End Get
    End Property

    Public ReadOnly Property HasPermission_DeleteOptionalField As Boolean
        Get
            Return Threading.Thread.CurrentPrincipal.IsInRole("Delete-OptionalFields")
        End Get
    End Property

End Class
