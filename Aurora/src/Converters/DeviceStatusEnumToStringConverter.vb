Imports System.Globalization
Imports System.Windows.Markup

Namespace Converters

    ''' <summary>
    ''' The localized text of a device status (any enumeration value; other values as their text).
    ''' Usable inline as a markup extension: Converter={cnv:DeviceStatusEnumToStringConverter}.
    ''' </summary>
    Public Class DeviceStatusEnumToStringConverter
        Inherits MarkupExtension
        Implements IValueConverter

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return Me
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is [Enum] Then Return ResourceTools.LocalizationExtension.GetEnumResource(value)
            Return If(value Is Nothing, String.Empty, value.ToString())
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function

    End Class

End Namespace
