Namespace Enums
''' <summary>
''' Implicit values: Global 0, Site 1, Visit 2. Adding a member mid-list renumbers later ones.
''' </summary>
Public Enum CardTemplateType
    <LocalizedDescription("Global", GetType(My.Resources.EnumResource))> [Global]
    <LocalizedDescription("Site", GetType(My.Resources.EnumResource))> Site
    <LocalizedDescription("Visit", GetType(My.Resources.EnumResource))> Visit
End Enum
End Namespace
