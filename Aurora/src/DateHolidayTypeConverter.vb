' Turns a date string in day-month-year form into a label built from its weekday. Strings that do
' not parse are passed through unchanged.
Imports System.Globalization
Imports System.Windows.Data

Public Class DateHolidayTypeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim dt As DateTime
        Dim format As String = "dd-MM-yyyy"
        ' The value must match "dd-MM-yyyy" exactly.
        If DateTime.TryParseExact(value, format, Nothing, DateTimeStyles.None, dt) Then
            ' DayOfWeek counts from Sunday as 0, so the +1 makes a Sunday give "Holiday Type 1"
            ' and a Saturday give "Holiday Type 7".
            Return String.Format("{0} {1}", "Holiday Type", (dt.DayOfWeek + 1).ToString)
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
