''' <summary>
''' {PermissionConverter} in XAML: the RoleToVisibilityConverter, which gives True (or Visible)
''' when the user holds the role named in the ConverterParameter.
''' </summary>
Public Class PermissionConverter
    Inherits System.Windows.Markup.MarkupExtension

    Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
        Return New RoleToVisibilityConverter()
    End Function

End Class
