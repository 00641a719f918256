''' <summary>
''' Adds no members or behavior beyond its XAML markup.
''' </summary>
Public Class TimeZoneDebugControl

End Class
