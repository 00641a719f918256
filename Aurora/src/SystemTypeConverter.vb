' Shows a localized display name for a bound object, using its runtime type name as the resource
' key.
Imports System.Globalization
Imports System.Windows.Data


Public Class SystemTypeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If (value Is Nothing) Then Return "" 'return empty string if nothing
        ' Only the short type name is used, so types with the same name in different namespaces
        ' share one resource entry.
        Return ResourceTools.LocalizationExtension.GetResource(value.GetType.Name, Nothing)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
