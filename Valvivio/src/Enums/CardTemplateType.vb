Namespace Enums
''' <summary>
''' Implicit values: Global 0, Site 1, Visit 2. Adding a member mid-list renumbers later ones.
''' The client's card sides and template targets follow: None 3, Side1 4, Side2 5, Both 6, Cards 7,
''' Front 8, SiteCardTemplate 9, DeviceCardTemplate 10, VisitHistoryItemCardTemplate 11.
''' </summary>
Public Enum CardTemplateType
    <LocalizedDescription("Global", GetType(My.Resources.EnumResource))> [Global]
    <LocalizedDescription("Site", GetType(My.Resources.EnumResource))> Site
    <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))> Visit
    <LocalizedDescription("None", GetType(My.Resources.EnumResource))> None
    <LocalizedDescription("Side1", GetType(My.Resources.EnumResource))> Side1
    <LocalizedDescription("Side2", GetType(My.Resources.EnumResource))> Side2
    <LocalizedDescription("Both", GetType(My.Resources.EnumResource))> Both
    <LocalizedDescription("Cards", GetType(My.Resources.EnumResource))> Cards
    <LocalizedDescription("Front", GetType(My.Resources.EnumResource))> Front
    <LocalizedDescription("SiteCardTemplate", GetType(My.Resources.EnumResource))> SiteCardTemplate
    <LocalizedDescription("DeviceCardTemplate", GetType(My.Resources.EnumResource))> DeviceCardTemplate
    <LocalizedDescription("VisitHistoryItemCardTemplate", GetType(My.Resources.EnumResource))> VisitHistoryItemCardTemplate
End Enum
End Namespace
