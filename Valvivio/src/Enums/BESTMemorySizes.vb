' The values 0, 1 and 2 are indexes, not byte counts. The size appears only in the member name.
Namespace Enums
Public Enum BESTMemorySizes
    Memory128K = 0
    Memory256K = 1
    Memory512K = 2
End Enum
End Namespace
