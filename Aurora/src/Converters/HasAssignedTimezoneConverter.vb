Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Binding converter reporting, as a Boolean for any target type, whether a TogglableDevice has a
''' time zone other than NotApplicable.
''' </summary>
Public Class HasAssignedTimezoneConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim thing As TogglableDevice = TryCast(value, TogglableDevice)
        If thing IsNot Nothing Then

            ' CBool(0) is False and CBool(1) is True.
            Return CBool(If(Equals(thing.AssignedTimeZone, TimeZone.NotApplicable), 0, 1))

        End If
        ' Nothing or any non-device value gives False.
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
