Namespace Enums
''' <summary>
''' Mirror of VistaDB.VistaDBType enum, so SQLAdapter doesn't have to reference VistaDB.NET40
''' </summary>
Public Enum VistaDBType
    ''' <summary>
    ''' Values are explicit and listed alphabetically rather than by number; each must equal the
    ''' VistaDB value it mirrors.
    ''' </summary>
    BigInt = 11
    [Bit] = 17
    [Char] = 1
    DateTime = 19
    [Decimal] = 14
    Float = 13
    Image = 20
    Int = 10
    Money = 15
    NChar = 2
    NText = 6
    NVarChar = 4
    Real = 12
    SmallDateTime = 23
    SmallInt = 9
    SmallMoney = 16
    Text = 5
    Timestamp = 24
    TinyInt = 8
    Uninitialized = -1
    UniqueIdentifier = 22
    Unknown = 31
    VarBinary = 21
    VarChar = 3
End Enum
End Namespace
