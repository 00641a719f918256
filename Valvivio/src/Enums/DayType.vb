Namespace Enums
''' <summary>The holiday kinds a schedule has hours for; SiteHoliday.HolidayType holds these numbers.</summary>
Public Enum DayType
    Holiday1 = 0
    Holiday2 = 1
    Holiday3 = 2
End Enum
End Namespace
