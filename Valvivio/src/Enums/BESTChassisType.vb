' Chassis kinds keep fixed, non-contiguous numbers. Only the first three carry a description key.
Namespace Enums
Public Enum BESTChassisType
    <LocalizedDescription("Cylindrical", GetType(My.Resources.EnumResource))> Cylindrical = 28899
    <LocalizedDescription("Mortise", GetType(My.Resources.EnumResource))> Mortise = 3168
    <LocalizedDescription("Custom", GetType(My.Resources.EnumResource))> Custom = 3169
    ''' <summary>
    ''' Undefined takes the next implicit value after Custom, so it is 3170. No member is 0, so an
    ''' unassigned variable of this type holds an unnamed 0.
    ''' </summary>
    Undefined
End Enum
End Namespace
