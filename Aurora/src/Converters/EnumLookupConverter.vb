Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows an enumeration value by its localized name; CardFormatSetup binds to the shared Instance.
''' </summary>
Public Class EnumLookupConverter
    Implements IValueConverter

    Public Shared ReadOnly Property Instance As New EnumLookupConverter()

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return ResourceTools.LocalizationExtension.GetEnumResource(value, Nothing)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
