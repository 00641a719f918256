' Days run backward from Sunday 1 to Monday 7. A System.DayOfWeek value cannot be cast here, since
' Monday is 1 there but 7 here.
Namespace Enums
Public Enum BESTDaysOfWeek
    Sunday = 1
    Saturday = 2
    Friday = 3
    Thursday = 4
    Wednesday = 5
    Tuesday = 6
    Monday = 7
End Enum
End Namespace
