''' <summary>
''' Daylight saving dates of a time zone for a given year, from its adjustment rules. The lock
''' export writes them into its DST_Value table.
''' </summary>
Friend NotInheritable Class DaylightSavingsForTimeZone

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The rule in force during the year, or Nothing when the zone has none for it.
    ''' </summary>
    Friend Shared Function GetAdjustmentRuleForYear(timeZone As TimeZoneInfo, year As Integer) As TimeZoneInfo.AdjustmentRule
        Return timeZone.GetAdjustmentRules().FirstOrDefault(Function(r) r.DateStart.Year <= year AndAlso r.DateEnd.Year >= year)
    End Function

    ''' <summary>
    ''' When daylight time starts in the year; DateTime.MinValue without a rule.
    ''' </summary>
    Friend Shared Function GetDaylightTransitionStartForYear(rule As TimeZoneInfo.AdjustmentRule, year As Integer) As DateTime
        If rule Is Nothing Then Return DateTime.MinValue
        Return GetTransitionDate(rule.DaylightTransitionStart, year)
    End Function

    ''' <summary>
    ''' When daylight time ends in the year; DateTime.MinValue without a rule.
    ''' </summary>
    Friend Shared Function GetDaylightTransitionEndForYear(rule As TimeZoneInfo.AdjustmentRule, year As Integer) As DateTime
        If rule Is Nothing Then Return DateTime.MinValue
        Return GetTransitionDate(rule.DaylightTransitionEnd, year)
    End Function

    ''' <summary>
    ''' A fixed rule names the day; a floating one the n-th weekday of the month, where week 5 is
    ''' the last such weekday.
    ''' </summary>
    Private Shared Function GetTransitionDate(transition As TimeZoneInfo.TransitionTime, year As Integer) As DateTime
        Dim day As DateTime
        If transition.IsFixedDateRule Then
            day = New DateTime(year, transition.Month, Math.Min(transition.Day, DateTime.DaysInMonth(year, transition.Month)))
        Else
            Dim first As New DateTime(year, transition.Month, 1)
            day = first.AddDays((7 + transition.DayOfWeek - first.DayOfWeek) Mod 7 + (transition.Week - 1) * 7)
            If day.Month <> transition.Month Then day = day.AddDays(-7)
        End If
        Return day.Add(transition.TimeOfDay.TimeOfDay)
    End Function

End Class
