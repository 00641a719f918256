Namespace Enums
''' <summary>Stored in IOCB.Type: 0 an output board point, 1 an input, as the comms services read them.</summary>
Public Enum IOCBType
    Undefined = -1
    Output = 0
    Input = 1
End Enum
End Namespace
