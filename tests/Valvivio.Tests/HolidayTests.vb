Imports System.Globalization
Imports System.Threading

''' <summary>Holiday: the upcoming dates shown for stored holidays.</summary>
Public Class HolidayTests

    <Fact>
    Public Sub AnAnnualBlockStoredInAnEarlierYearStillShowsItsNextOccurrence()
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim today = Date.Today
            ' The block runs 1 to 2 January; once it has passed this year, next year's is shown.
            Dim year = If(today > New Date(today.Year, 1, 2), today.Year + 1, today.Year)

            Dim upcoming = Holiday.GetUpcomingAnnualDates(New Date(2000, 1, 1), New Date(2000, 1, 2))

            Assert.Equal($"01 - 02 Jan {year}", upcoming)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
