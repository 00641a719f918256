Namespace Enums
''' <summary>
''' Stored in Holiday.RecurrenceMode: 0 falls on its date once, 1 on the same month and day every
''' year, 2 on a pattern (no date), as the comms services read them.
''' </summary>
Public Enum HolidayRecurrenceMode
    Once = 0
    Annually = 1
    AnnuallyBasedOnPattern = 2
    ByDate = 3
    OnlyOnce = Once
    AnnuallyOnPattern = AnnuallyBasedOnPattern
    SingleDate = Once
    YearDay = Annually
    Advanced = AnnuallyBasedOnPattern
    DateRange = ByDate
End Enum
End Namespace
