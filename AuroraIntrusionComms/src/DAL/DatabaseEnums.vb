' Declares fixed integer codes for database column types and for card credential formats, with
' every member's value given explicitly rather than taken from its position.
Namespace DAL

    Public Enum DbDataType As Integer
        Bit = 3
        DateTime = 6
        [Decimal] = 7
        Timestamp = 1
        Image = 1
        Int = 11
        [Long] = 12
        NVarChar = 16
        UniqueIdentifier = 9
        ''' <summary>
        ''' The hex literal &amp;HCA equals 202 in decimal.
        ''' </summary>
        Structured = &HCA
    End Enum

    Public Enum CredentialType As Integer
        Valvivio = 0
        Corporate1000 = 1
        LargeCardDecimal = 2
        LargeCardHex = 3
        Standard26 = 4
        H10304 = 5
        OEM20Bit = 6
        OEM24Bit = 7
        SymelorIntegratedCredential17Byte = 8
        Corporate100048 = 9
        H10302 = 10
        SymelorUID = 11
        MobileBLE = 12
    End Enum

End Namespace
