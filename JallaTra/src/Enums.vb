Namespace Enums

    ''' <summary>
    ''' The kind of communication server a Comms object runs as. This library runs as VirtualElevator;
    ''' Reverse and Default are the reverse-networking and normal K32/K8 paths.
    ''' </summary>
    Public Enum CommsType
        [Default] = 0
        Reverse = 1
        VirtualElevator = 2
    End Enum

    ''' <summary>
    ''' Panel.ConnectionType: how a panel is reached.
    ''' </summary>
    Public Enum ConnectionType
        Serial = 0
        Network = 1
    End Enum

    ''' <summary>
    ''' Opcodes and requested actions of the older panels' protocol (values as the other
    ''' communication services use them).
    ''' </summary>
    Public Enum OptCodes
        Verify_Data = 0
        Panel_Type = 5
        Get_Total_Transaction_Count = 6
        Get_Unique_Code = 36
        Get_Door_Status = 38
        Get_Serial_Numbers = 61
        Get_Point_Names = 68
        Get_Point_Description = 69
        UPLOAD_FROM_ACU = 73
        GO_ONLINEKEPP = 114
        GO_ONLINE = 115
        CYVORIA_GO_ONLINE = 122
        Panel_Status = 144
        PS3000_IOCB_Pulse = 150
        CYVORIA_Module_Status = 159
    End Enum

    ''' <summary>
    ''' DeviceStatus.Status of a panel: 0 is communicating, 2 is not communicating.
    ''' </summary>
    Public Enum Status
        Connected = 0
        NoApplicationReady = 2
    End Enum

    ''' <summary>
    ''' Panel.Type of the virtual elevator panels: KF the KONE panel, KE the TKE lift I/O panel.
    ''' </summary>
    Public Enum Types
        KF = 13
        KE = 14
    End Enum

    Public Module Delimiters
        Public Const COMMA_DELIMITER As String = ","
    End Module

#Region "KONE"

    ' The KONE protocol's numbers are held in this one place. Only the heartbeat's message type
    ' (&H8002) and the first header byte this side sends (&H81) come from the code; the other
    ' values are this library's choice.

    ''' <summary>
    ''' First header byte: the sender's byte order.
    ''' </summary>
    Public Enum MessageOrder As Byte
        BYTE_ORDER_BIG_ENDIAN = &H80
        BYTE_ORDER_LITTLE_ENDIAN = &H81
    End Enum

    Public Enum ApplicationID As UShort
        APP_DESTINATION_CALL = 1
        APP_ACCESS_CONTROL = 3
    End Enum

    Public Enum MessageType As UShort
        MSG_UNDEFINED = 0
        MSG_DESTINATION_CALL = 1
        MSG_PARAMETER_STORAGE = 2
        MSG_ACCESS_CONTROL = 3
        MSG_KMP = 4
        MSG_EMC_TCP = 5
        MSG_VERSION_NEGOATION = 6
        MSG_EMC_TEST_TOOL = 7
        MSG_HEARTBEAT = &H8002
    End Enum

    ''' <summary>
    ''' Sub-header message type (the first two bytes of the sub-header).
    ''' </summary>
    Public Enum ApplicationMessageType As UShort
        DOP_GLOBAL_DEFAULT_MASK = 1
        COP_GLOBAL_DEFAULT_MASK = 2
        DOP_DEFAULT_MASK = 3
        COP_DEFAULT_MASK = 4
        OPEN_DOP = 5
        OPEN_COP = 6
        DOP_CLOSED = 7
        COP_CLOSED = 8
        DOP_MESSAGE = 9
        OPEN_DOP_CALL_TYPE = 10
        STATUS_REQUEST = 11
        STATUS_RESPONSE = 12
        DISCONNECT = 13
        DESTINATION_CALL = 14
        TRANSPORTATION_MESSAGE = 15
    End Enum

    ''' <summary>
    ''' KONEGlobalMask.[Type]: Source is the DOP mask (with source bits), DOP the same, COP the car.
    ''' </summary>
    Public Enum MaskType
        Source = 0
        DOP = 0
        COP = 1
    End Enum

    ''' <summary>
    ''' KONEGlobalMask.[State] and the mask's connected/disconnected control bit.
    ''' </summary>
    Public Enum State
        Disconnected = 0
        Connected = 1
    End Enum

#End Region

    ''' <summary>
    ''' TKE message identifiers, sent as the first field of the TKE header.
    ''' </summary>
    Public Enum TKECommands As UShort
        RegisterCall = 1
        DispatchEvent = 2
        CardSwipe = 3
        ESConfiguration = 4
    End Enum

End Namespace
