' Shows DBNull or null as an empty string and passes any other value through unchanged; converting
' back is not supported.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class DBNullToEmptyStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' IsDBNull returns False for Nothing, so the second test is what catches null; Or
        ' evaluates both sides either way.
        If IsDBNull(value) Or value Is Nothing Then
            Return String.Empty
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
