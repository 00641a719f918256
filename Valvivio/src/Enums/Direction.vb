' In is 0 and Out is 1. In is bracketed because it is a keyword, and its description key is "In1".
Namespace Enums
Public Enum Direction
    <LocalizedDescription("In1", GetType(My.Resources.EnumResource))> [In]
    <LocalizedDescription("Out", GetType(My.Resources.EnumResource))> Out
End Enum
End Namespace
