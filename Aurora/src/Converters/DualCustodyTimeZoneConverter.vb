Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Between DualCustody.DualCustodyTimeZone and the picker of the site's schedules: AllDay and
''' NotApplicable (the Enabled box's values) are not in the list, so they show as no selection,
''' and a cleared selection writes nothing back, leaving the box's value in place.
''' </summary>
Public Class DualCustodyTimeZoneConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return TryCast(value, TimeZoneSettingsBySite)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return If(value, Binding.DoNothing)
    End Function
End Class
End Namespace
