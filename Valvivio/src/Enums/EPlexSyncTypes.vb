' Two sync kinds, Full at 0 and Differential at 1, so a default value means a full sync.
Namespace Enums
    Public Enum EPlexSyncTypes
        <LocalizedDescription("FullSync", GetType(My.Resources.EnumResource))>
        Full = 0
        <LocalizedDescription("DifferentialSync", GetType(My.Resources.EnumResource))>
        Differential = 1
    End Enum
End Namespace
