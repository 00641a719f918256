' The values 0 and 1 are indexes. The actual rate appears only in the member name and description
' key.
Namespace Enums
Public Enum BaudRate
    <LocalizedDescription("baud57600", GetType(My.Resources.EnumResource))> baud57600 = 0
    <LocalizedDescription("baud115200", GetType(My.Resources.EnumResource))> baud115200 = 1
End Enum
End Namespace
