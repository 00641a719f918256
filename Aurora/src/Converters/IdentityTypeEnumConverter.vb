Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Shows a Jalvaro identity type (JalvaroSettingsPage's IdentityEnumConverter) by its localized name.
''' </summary>
Public Class IdentityTypeEnumConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return Nothing
        Return ResourceTools.LocalizationExtension.GetEnumResource(value, Nothing)
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
