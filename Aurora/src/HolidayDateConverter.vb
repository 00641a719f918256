' Turns a bound SiteHoliday into display text by picking a format from its recurrence mode.
' One-off holidays show day, month and year, and annual ones show day and month. Pattern holidays
' join a localized week word, day name and month name. A null value or an unknown mode gives an
' empty string.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Data
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Class HolidayDateConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object,
   culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim holidayDate As String
        Dim recurrenceWeekDescription As String
        Dim recurrenceDay As String
        Dim recurrenceMonth As String

        If value Is Nothing Then

            holidayDate = String.Empty

        Else

            ' Any non-null value must be a SiteHoliday, or the cast throws.
            Select Case CType(value, SiteHoliday).Holiday.RecurrenceMode

                Case HolidayRecurrenceMode.OnlyOnce

                    ' Parse reads HolidayDate with the current culture, so the stored text must
                    ' match that culture's date format.
                    holidayDate = DateTime.Parse(CType(value, SiteHoliday).Holiday.HolidayDate).ToString("dd MMM yyyy")

                Case HolidayRecurrenceMode.Annually

                    holidayDate = DateTime.Parse(CType(value, SiteHoliday).Holiday.HolidayDate).ToString("dd MMM")

                Case HolidayRecurrenceMode.AnnuallyOnPattern

                    Dim recurrenceWeek As Integer = CInt(CType(value, SiteHoliday).Holiday.RecurrenceWeek)
                    recurrenceWeekDescription = String.Empty
                    ' Only weeks 1 to 5 are mapped, and 5 means the last week. Any other number
                    ' leaves the word empty, so the result starts with a space.
                    Select Case recurrenceWeek
                        Case 1
                            recurrenceWeekDescription = ResourceTools.LocalizationExtension.GetResource("First", Nothing)
                        Case 2
                            recurrenceWeekDescription = ResourceTools.LocalizationExtension.GetResource("Second", Nothing)
                        Case 3
                            recurrenceWeekDescription = ResourceTools.LocalizationExtension.GetResource("Third", Nothing)
                        Case 4
                            recurrenceWeekDescription = ResourceTools.LocalizationExtension.GetResource("Fourth", Nothing)
                        Case 5
                            recurrenceWeekDescription = ResourceTools.LocalizationExtension.GetResource("Last", Nothing)
                    End Select
                    ' GetDayName takes a DayOfWeek, where 0 is Sunday.
                    recurrenceDay = Thread.CurrentThread.CurrentCulture.DateTimeFormat.GetDayName(CType(value, SiteHoliday).Holiday.RecurrenceDay)
                    ' MonthName accepts only 1 to 12 and throws for other values.
                    recurrenceMonth = MonthName(CType(value, SiteHoliday).Holiday.RecurrenceMonth)
                    holidayDate = recurrenceWeekDescription & " " & recurrenceDay & " " & ResourceTools.LocalizationExtension.GetResource("In1", Nothing) & " " & recurrenceMonth

                Case Else

                    holidayDate = String.Empty

            End Select

        End If

        Return holidayDate

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object,
        culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        ' ConvertBack ignores its input and always returns True.
        Return True

    End Function

End Class
