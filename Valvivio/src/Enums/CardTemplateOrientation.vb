' Card orientations with implicit values Custom 0 through CR79Portrait 4. Adding a member mid-list
' renumbers every member after it.
Namespace Enums
Public Enum CardTemplateOrientation
    <LocalizedDescription("Custom", GetType(My.Resources.EnumResource))> Custom
    <LocalizedDescription("CR80Landscape", GetType(My.Resources.EnumResource))> CR80Landscape
    <LocalizedDescription("CR79Landscape", GetType(My.Resources.EnumResource))> CR79Landscape
    <LocalizedDescription("CR80Portrait", GetType(My.Resources.EnumResource))> CR80Portrait
    <LocalizedDescription("CR79Portrait", GetType(My.Resources.EnumResource))> CR79Portrait
End Enum
End Namespace
