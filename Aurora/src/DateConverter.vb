' Two WPF value converters turn raw database values into display values. A direction value becomes
' a resource string from Utils.GetEnumResource, and a UTC timestamp becomes local time. Both
' return the "Unknown" resource for DBNull, and ConvertBack just returns True.
Imports System.Globalization
Imports System.Windows.Data
Public Class DirectionConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsDBNull(value) Then
            Return Utils.GetEnumResource("Unknown")
        End If


        ' Only Out gets its own label; any other non-null value falls through to the In1 resource.
        If value = Enums.Direction.Out Then
            Return Utils.GetEnumResource("Out")
        End If

        Return Utils.GetEnumResource("In1")
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return True
    End Function
End Class

Public Class DateConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If IsDBNull(value) Then
            Return Utils.GetEnumResource("Unknown")
        End If

        ' SpecifyKind only marks the value as UTC without shifting it, so the next line converts
        ' it once: 12:00 UTC becomes 14:00 in a UTC+2 local zone.
        Dim timeAndDate As DateTime = DateTime.SpecifyKind(value, DateTimeKind.Utc)
        timeAndDate = TimeZoneInfo.ConvertTimeFromUtc(timeAndDate, TimeZoneInfo.Local)

        Return timeAndDate
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Return True
    End Function
End Class
