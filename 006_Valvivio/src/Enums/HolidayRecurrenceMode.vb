Namespace Enums
Public Enum HolidayRecurrenceMode
    ''' <summary>A stored 0 is read as Annually, as SiteHoliday does.</summary>
    Annually = 0
    Once = 1
    AnnuallyBasedOnPattern = 2
    ByDate = 3
    OnlyOnce = Once
    AnnuallyOnPattern = AnnuallyBasedOnPattern
End Enum
End Namespace
