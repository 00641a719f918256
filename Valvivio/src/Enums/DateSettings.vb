' Three date selection modes numbered 0 to 2.
Namespace Enums
Public Enum DateSettings
    DateRange = 0
    LastNumberOfDays = 1
    OneDay = 2
End Enum
End Namespace
