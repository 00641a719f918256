' Names five panel models with their PanelType numbers (6 to 9 and 11). There is no 0 member, so a
' default value matches none of them.
Namespace Enums
Public Enum PanelICUType
    <LocalizedDescription("DSCPC1616", GetType(My.Resources.EnumResource))> DSCPC1616 = 6
    <LocalizedDescription("DSCPC1832", GetType(My.Resources.EnumResource))> DSCPC1832 = 7
    <LocalizedDescription("DSCPC1864", GetType(My.Resources.EnumResource))> DSCPC1864 = 8
    <LocalizedDescription("DSCMaxsys", GetType(My.Resources.EnumResource))> DSCMaxsys = 9
    <LocalizedDescription("DMPXR550", GetType(My.Resources.EnumResource))> DMPXR550 = 11
End Enum
End Namespace
