' Column type codes with fixed, non-contiguous numbers. These are stored values, so keep them as
' they are.
Namespace Enums
Public Enum DbDataType
    Bit = 3
    DateTime = 6
    [Decimal] = 7
    Image = 1
    Int = 11
    [Long] = 12
    NVarChar = 16
    ''' <summary>
    ''' Timestamp and Image both equal 1, so a stored 1 converts back to a single name and cannot
    ''' tell them apart.
    ''' </summary>
    Timestamp = 1
    UniqueIdentifier = 9
    Structured = 202
    Table = 99
    TinyInt = 20
    SmallInt = 26
    VarChar = 22
End Enum
End Namespace
