' Builds the fixed option lists a holiday recurrence editor can offer, once at construction: every
' DayOfWeek value, every HolidayRecurrenceMode value, the twelve months and five week ordinals.
Imports System.Collections.Generic

Class HolidayRecurrenceViewModel

#Region "Properties"
    Public Property DayOfWeekValues As List(Of EnumListItem)
    Public Property MonthValues As List(Of NumberedListItem)
    Public Property WeekValues As List(Of NumberedListItem)
    Public Property HolidayRecurrenceModes As List(Of EnumListItem)
#End Region

    Public Sub New()
        DayOfWeekValues = New List(Of EnumListItem)
        MonthValues = New List(Of NumberedListItem)
        WeekValues = New List(Of NumberedListItem)
        HolidayRecurrenceModes = New List(Of EnumListItem)

        ' Enum.GetValues returns members sorted by underlying value, so Sunday (0) is first and
        ' Saturday (6) last.
        For Each val As Object In System.Enum.GetValues(GetType(DayOfWeek))
            DayOfWeekValues.Add(New EnumListItem(val, "", ""))
        Next

        For Each val As Object In System.Enum.GetValues(GetType(Valvivio.Enums.HolidayRecurrenceMode))
            HolidayRecurrenceModes.Add(New EnumListItem(val, "", ""))
        Next

        Dim months As List(Of String) = New List(Of String)({"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"})
        ' Index i becomes month number i + 1, so "January" at index 0 gets 1 and "December" gets
        ' 12.
        For i As Integer = 0 To months.Count - 1
            MonthValues.Add(New NumberedListItem(i + 1, months(i)))
        Next

        WeekValues.Add(New NumberedListItem(1, "First"))
        WeekValues.Add(New NumberedListItem(2, "Second"))
        WeekValues.Add(New NumberedListItem(3, "Third"))
        WeekValues.Add(New NumberedListItem(4, "Fourth"))
        ' The fifth entry keeps the number 5 but is labelled "Last" rather than "Fifth".
        WeekValues.Add(New NumberedListItem(5, "Last"))
    End Sub
End Class
