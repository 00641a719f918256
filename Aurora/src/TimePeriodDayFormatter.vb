Imports System.Windows.Data

''' <summary>
''' Converts date to Day Of The Week
''' </summary>
Friend Class TimePeriodDayFormatter

    Implements IValueConverter

    ''' <summary>
    ''' Parsed with the current culture; unparsable input, including Nothing, shows as empty.
    ''' "dddd" gives the full day name in the current culture.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim myDate As DateTime
        If DateTime.TryParse(value, myDate) Then
            ' Only return the day of the week.
            Return myDate.ToString("dddd")
        Else
            Return ""
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim myDate As DateTime
        ' A failed parse leaves myDate at DateTime.MinValue, and its weekday is then used.
        DateTime.TryParse(value, myDate)
        ' A bare day name, as produced by Convert, is matched against the current culture's names.
        Dim dayIndex As Integer = Array.IndexOf(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DayNames, value)
        If dayIndex >= 0 Then myDate = DateTime.MinValue.AddDays((dayIndex - DateTime.MinValue.DayOfWeek + 7) Mod 7)
        Dim diff As Integer = 0
        Dim DayOfMonth As Date = DateAndTime.Today
        ' Maps the weekday into the current Sunday-to-Saturday week, since DayOfWeek counts
        ' Sunday as 0. Example: today Wednesday (3) and Friday (5) gives today +2.
        If myDate.DayOfWeek >= DateAndTime.Now.DayOfWeek Then
            diff = myDate.DayOfWeek - DateAndTime.Now.DayOfWeek
            DayOfMonth = DayOfMonth.AddDays(diff)
        Else
            ' Example: today Wednesday (3) and Monday (1) gives (3 - 1) * -1 = -2. The result
            ' is always at midnight.
            diff = (DateAndTime.Now.DayOfWeek - myDate.DayOfWeek) * -1
            DayOfMonth = DayOfMonth.AddDays(diff)
        End If
        Return DayOfMonth
    End Function
End Class

''' <summary>
''' Converts date to Time
''' </summary>
Friend Class TimePeriodTimeFormatter

    Implements IValueConverter

    ''' <summary>
    ''' Formats in 24-hour time, for example 14:05:00, using the current culture for parsing.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim myDate As DateTime
        If DateTime.TryParse(value, myDate) Then
            ' Only return the time.
            Return myDate.ToString("HH:mm:ss")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Uses the same weekday mapping as TimePeriodDayFormatter and returns that day at the
    ''' parsed time.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim myDate As DateTime
        DateTime.TryParse(value, myDate)
        Dim diff As Integer = 0
        Dim DayOfMonth As Date = DateAndTime.Today
        If myDate.DayOfWeek >= DateAndTime.Now.DayOfWeek Then
            diff = myDate.DayOfWeek - DateAndTime.Now.DayOfWeek
            DayOfMonth = DayOfMonth.AddDays(diff)
        Else
            diff = (DateAndTime.Now.DayOfWeek - myDate.DayOfWeek) * -1
            DayOfMonth = DayOfMonth.AddDays(diff)
        End If
        Return DayOfMonth.Add(myDate.TimeOfDay)
    End Function
End Class
