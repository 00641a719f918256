' All is 0 and Unknown is 1; In needs brackets because it is a keyword, and its resource key is
' In1 rather than its name.
Imports Valvivio.DAL

Namespace Enums
Public Enum AlarmWatchDirection
    <LocalizedDescription("All", GetType(My.Resources.EnumResource))> All = 0
    <LocalizedDescription("Unknown", GetType(My.Resources.EnumResource))> Unknown = 1
    <LocalizedDescription("In1", GetType(My.Resources.EnumResource))> [In] = 2
    <LocalizedDescription("Out", GetType(My.Resources.EnumResource))> Out = 3
End Enum
End Namespace
