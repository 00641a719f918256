' Eight holiday slots numbered from zero, so H1 is 0 and H8 is 7.
Namespace Enums
Public Enum BESTHolidayTypes
    H1 = 0
    H2 = 1
    H3 = 2
    H4 = 3
    H5 = 4
    H6 = 5
    H7 = 6
    H8 = 7
End Enum
End Namespace
