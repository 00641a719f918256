' Four modes numbered 0 to 3, so a default value is CardOnly, and each resource key matches its
' member name exactly.
Namespace Enums
    Public Enum EPlexTimeZoneMode
        <LocalizedDescription("CardOnly", GetType(My.Resources.EnumResource))>
        CardOnly = 0
        <LocalizedDescription("CardAndKeypad", GetType(My.Resources.EnumResource))>
        CardAndKeypad = 1
        <LocalizedDescription("PINOnly", GetType(My.Resources.EnumResource))>
        PINOnly = 2
        <LocalizedDescription("CardOrKeypad", GetType(My.Resources.EnumResource))>
        CardOrKeypad = 3
    End Enum
End Namespace
