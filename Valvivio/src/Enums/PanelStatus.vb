' Numbers four panel states 0 to 3 by declaration order. Active is therefore the default value,
' and inserting a line renumbers the members after it.
Namespace Enums
Public Enum PanelStatus
    <LocalizedDescription("Active", GetType(My.Resources.EnumResource))> Active
    <LocalizedDescription("Disabled", GetType(My.Resources.EnumResource))> Disabled
    <LocalizedDescription("Inactive", GetType(My.Resources.EnumResource))> Inactive
    <LocalizedDescription("DisasterRecovery", GetType(My.Resources.EnumResource))> DisasterRecovery
End Enum
End Namespace
