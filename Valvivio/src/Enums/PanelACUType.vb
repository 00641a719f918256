' Names nine panel models with the numbers PanelType gives them, so converting by number keeps the
' model. Together with PanelECUType and PanelICUType, these cover PanelType 0 to 17 and 50 without
' overlap.
Namespace Enums
Public Enum PanelACUType
    <LocalizedDescription("CA8000", GetType(My.Resources.EnumResource))> CA8000 = 0
    <LocalizedDescription("CA4000", GetType(My.Resources.EnumResource))> CA4000 = 1
    <LocalizedDescription("CA200", GetType(My.Resources.EnumResource))> CA200 = 2
    <LocalizedDescription("CA100", GetType(My.Resources.EnumResource))> CA100 = 3
    <LocalizedDescription("CA8WLS", GetType(My.Resources.EnumResource))> CA8WLS = 10
    <LocalizedDescription("CA150WLN", GetType(My.Resources.EnumResource))> CA150WLN = 12
    <LocalizedDescription("KC2A", GetType(My.Resources.EnumResource))> KC2A = 15
    <LocalizedDescription("KC4A", GetType(My.Resources.EnumResource))> KC4A = 16
    <LocalizedDescription("KC8A", GetType(My.Resources.EnumResource))> KC8A = 17
    ''' <summary>
    ''' ACU's 100 lands on DMP and Infiniti1Qty12 in PanelType, not on PanelType.ACU (94).
    ''' </summary>
    ACU = 100
End Enum
End Namespace
