' Explicit codes with gaps between them, and Unknown set to -1, apart from all the others.
Namespace Enums
    Public Enum EPlexFileTypes
        SystemFile = 0
        RecordFile = 3
        CircularFile = 6
        AVLFile = 10
        DeletedFile = 13
        Unknown = -1
    End Enum
End Namespace
