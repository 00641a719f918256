/*
 * Declares integer codes and display texts for the wireless layer: transaction types,
 * multi-segment message classes, RF messages, PMS states and types, signal strength, SOAP faults,
 * subscription events, time sync, reservations, timers, token key services and thread-pool
 * callback states. Most members carry a StringValue attribute with a display text or short code.
 * Members with no initializer take the previous value plus one, so inserting or reordering members
 * shifts the numbers of those after them. Some enums reuse each other's numbers: a few
 * subscription events have the same values as transaction codes.
 */
using System;
using System.Linq;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Transaction codes mostly sit in the 0x3000 block, written as hex literals whose digits step
    /// like decimal numbers, so 0x3009 is followed by 0x3010 and 0x300A through 0x300F are never
    /// assigned.
    /// </summary>
    public enum eTRANSTYPES
    {
        /// <summary>
        /// NO_TRANS_TYPE is 0 and so also default(eTRANSTYPES); a field that was never set reads as
        /// this member.
        /// </summary>
        [StringValue("No Transaction Type")]
        NO_TRANS_TYPE = 0,
        [StringValue("Cancel card thoughout all doors")]
        CANCEL_CARD = 0x3001,
        [StringValue("Block Guests")]
        BLOCK_GUESTS = 0x3002,
        [StringValue("Unblock Guests")]
        UNBLOCK_GUESTS = 0x3003,
        [StringValue("Block Staff")]
        BLOCK_STAFF = 0x3004,
        [StringValue("Unblock staff")]
        UNBLOCK_STAFF = 0x3005,
        [StringValue("Cancel Guests")]
        CANCEL_GUESTS = 0x3006,
        [StringValue("Block group of staff")]
        BLOCK_GROUP_OF_STAFF = 0x3007,
        [StringValue("Unblock group of staff")]
        UNBLOCK_GROUP_OF_STAFF = 0x3008,
        [StringValue("Emergency Lock out on")]
        ELO_KEY_ON = 0x3009,
        [StringValue("Emergency Lock out off")]
        ELO_KEY_OFF = 0x3010,
        [StringValue("Passage Default - Latch Lock")]
        PASSAGE_DEFAULT_LATCH = 0x3011,
        [StringValue("Passage Always - Unlatch Lock")]
        PASSAGE_ALWAYS_UNLATCH = 0x3012,
        [StringValue("Room Move")]
        ROOM_MOVE = 0x3013,
        [StringValue("Extend Guest Stay")]
        EXTEND_GUEST_STAY = 0x3014,
        [StringValue("Interrogation request")]
        INTEROGATION_REQUEST,
        [StringValue("Adjust DST")]
        ADJUST_DST,
        [StringValue("Adjust lock time")]
        ADJUST_LOCK_TIME,
        [StringValue("Request firmware version")]
        REQ_FIRMWARE_VERSION,
        [StringValue("Send firmware ARM")]
        SND_FIRMWARE_ARM = 0x3019,
        [StringValue("Send firmware AVR")]
        SND_FIRMWARE_AVR = 0x3020,
        [StringValue("Send firmware ZPRO STACK")]
        SND_FIRMWARE_ZPROSTACK,
        [StringValue("Send Wake-up Interval")]
        SND_WAKEUP_INTERVAL,
        [StringValue("Send RF ON")]
        SND_RF_ON,
        [StringValue("Send RF OFF")]
        SND_RF_OFF,
        [StringValue("Add Guests")]
        ADD_GUESTS,
        [StringValue("Latch/Unlatch lock - toggle")]
        LATCH_UNLATCH_TOGGLE = 0x3027,
        [StringValue("Send UNJOIN")]
        SND_UNJOIN = 0x3028,
        [StringValue("Send All HUB firmware")]
        SND_ALL_HUB_FIRMWARE = 0x3029,
        [StringValue("Send All LOCK firmware")]
        SND_ALL_LOCK_FIRMWARE = 0x3030,
        [StringValue("Get HUB Stats info")]
        GET_HUB_INFO = 0x3031,
        [StringValue("Undefined")]
        UNDEFINED = 6,
        [StringValue("Send Add VIP Key")]
        SND_ADD_VIP_KEY = 0x3032,
        [StringValue("Send Update VIP Key")]
        SND_UPDATE_VIP_KEY,
        [StringValue("Send Delete VIP Key")]
        SND_DELETE_VIP_KEY,
        [StringValue("Change Pass Levels")]
        CHANGE_PASS_LEVELS,
        [StringValue("Send Floor Lock Down")]
        SND_FLOOR_LOCK_DOWN,
        [StringValue("Change Elevator Mask")]
        CHANGE_ELEVATOR_MASK,
        [StringValue("Manual")]
        MHAL_MANUAL
    }

    /// <summary>
    /// Each trailing comment gives another name for the code. Every member has an explicit value,
    /// so reordering does not change any number. Declaration order is not numeric order:
    /// Lock_Configuration 0x00FF comes before OTA_Message 0x0020.
    /// </summary>
    [Serializable]
    public enum eMultiSegmentMessageClass
    {
        Gateway_Configuration = 0x0001, // DEVICE_SETUP;
        Gateway_Control = 0x0002, // DEVICE_CONTROL;
        ZigBee_Network_Control = 0x0003, // ZIGBEE_NETWORK_CONTROL;
        Firmware_Update = 0x0004, // FIRMWARE_UPDATE;

        Gateway_Identification = 0x0010, // DEVICE_IDENTIFICATION;
        Gateway_Status = 0x0011, // DEVICE_STATUS;
        Gateway_Request = 0x0012, // DEVICE_REQUEST;
        ZigBee_Network_Topology = 0x0013, // ZIGBEE_NETWORK_TOPOLOGY;
        Gateway_Firmware_Store_Status = 0x0014, // DEVICE_FIRMWARE_STORE_STATUS;
        Device_Status = 0x0015, // DEVICE_LIST_STATUS;
        Channel_Scan_Report = 0x0016, // CHANNEL_SCAN_REPORT;
        OTA_File_Transfer_Status = 0x0017, // OTA_FILE_TRANSFER_STATUS;
        Gateway_Event_Log = 0x0018, // EVENT_LOG_DEVICE_STATUS;

        Transaction_Status = 0x0080, // TRANSACTION_STATUS;

        Lock_Configuration = 0x00ff, // LOCK_DEVICE_SETUP;
        OTA_Message = 0x0020, // OTA_MESSAGE;
        /// <summary>
        /// The 0xF0xx values form a separate high block: the secure firmware code at 0xF001 and the
        /// lock request, identification, status and control codes at 0xF020 and 0xF024 to 0xF026.
        /// </summary>
        Device_Secure_Firmware_Update_Information = 0XF001, // DEVICE_SECURE_UPDATE_INFO;

        Lock_Request = 0xF020, // LOCK_DEVICE_REQUEST;
        Lock_Identification = 0xF024, // LOCK_DEVICE_IDENTIFICATION;
        Lock_Status = 0xF025, // LOCK_DEVICE_STATUS;
        Lock_Control = 0xF026, // LOCK_DEVICE_CONTROL;

        //Message Received
        Message_Received = 0XFEF0,
        //Message Error
        Message_Error = 0XFEF1,
        //Message Unsupported
        Message_Unsupported = 0XFEF2,

        /// <summary>
        /// UNDEFINDED is 0xFFFF, the all-ones 16-bit value. The enum's underlying type is int, so
        /// nothing forces other codes to stay below it.
        /// </summary>
        UNDEFINDED = 0xFFFF,

        // The names the client library uses.
        GatewayConfig = Gateway_Configuration,
        /// <summary>
        /// GatewayConfig and GatewayControl share the values 1 and 2 with Gateway_Configuration and
        /// Gateway_Control, so parsing either name gives the same value. ToString or Enum.GetName
        /// on 1 or 2 may return either name, because .NET does not specify which of two equal
        /// members it picks.
        /// </summary>
        GatewayControl = Gateway_Control
    };

    /// <summary>
    /// The values are 0, 1 and 2 in declaration order. Each StringValue repeats the qualified
    /// member name.
    /// </summary>
    public enum eRF_MSG_TYPE
    {
        [StringValue("eRF_MSG_TYPE.JoinOn")]
        JoinOn = 0,

        [StringValue("eRF_MSG_TYPE.JoinOff")]
        JoinOff,

        [StringValue("eRF_MSG_TYPE.Destroy")]
        Destroy
    }

    /// <summary>
    /// Starts at 1, so default(ePMS_STATUS), which is 0, matches no member. PMS_STS_ACTIVE is 2 and
    /// PMS_STS_LAST is 3.
    /// </summary>
    public enum ePMS_STATUS
    {
        [StringValue("IDLE")]
        PMS_STS_IDLE = 1,
        [StringValue("ACTIVE")]
        PMS_STS_ACTIVE,
        [StringValue("LAST")]
        PMS_STS_LAST
    }

    /// <summary>
    /// Also starts at 1: PMS_MICROS is 1, PMS_WS 2, KIM_ENCODER 3 and SEC_KEY_GEN 4, and 0 has no
    /// name.
    /// </summary>
    public enum ePMS_TYPE
    {
        [StringValue("MICROS")]
        PMS_MICROS = 1,
        [StringValue("WEB SERVICE")]
        PMS_WS,
        [StringValue("KIM ENCODER")]
        KIM_ENCODER,
        [StringValue("SEC KEY GENERATION")]
        SEC_KEY_GEN
    }

    /// <summary>
    /// Link quality falls as the value rises, from LinkExcellent at 1 to LinkNo at 6, so among
    /// those a smaller number means a better link. LinkOffline is -1, below all of them, and 0 has
    /// no member, so a numeric comparison must handle -1 separately.
    /// </summary>
    public enum eSignalStrength
    {
        [StringValue("eSignalStrength.LinkOffline")]
        LinkOffline = -1,
        [StringValue("eSignalStrength.LinkExcellent")]
        LinkExcellent = 1,
        [StringValue("eSignalStrength.LinkVeryGood")]
        LinkVeryGood,
        [StringValue("eSignalStrength.Linkgood")]
        LinkGood,
        [StringValue("eSignalStrength.LinkFair")]
        LinkFair,
        [StringValue("eSignalStrength.LinkPoor")]
        LinkPoor,
        [StringValue("eSignalStrength.LinkNo")]
        LinkNo
    }

    /// <summary>
    /// Codes 0 to 25 run without gaps, and NoError is 0, the default value.
    /// </summary>
    public enum eSoapFaults
    {
        [StringValue("eSoapFaults.NoError")]
        NoError = 0,

        [StringValue("eSoapFaults.NoAuthentification")]
        NoAuthentification = 1,

        [StringValue("eSoapFaults.PingFailed")]
        PingFailed = 2,

        [StringValue("eSoapFaults.HubServerAlreadyExists")]
        HubServerAlreadyExists = 3,

        [StringValue("eSoapFaults.HubServerNotRegistered")]
        HubServerNotRegistered = 4,

        [StringValue("eSoapFaults.RegisterHubServerFailed")]
        RegisterHubServerFailed = 5,

        [StringValue("eSoapFaults.UnRegisterHubServerFailed")]
        UnRegisterHubServerFailed = 6,

        [StringValue("eSoapFaults.HubAlreadyExists")]
        HubAlreadyExists = 7,

        [StringValue("eSoapFaults.HubNotRegistered")]
        HubNotRegistered = 8,

        [StringValue("eSoapFaults.RegisterHubFailed")]
        RegisterHubFailed = 9,

        [StringValue("eSoapFaults.UnRegisterHubFailed")]
        UnRegisterHubFailed = 10,

        [StringValue("eSoapFaults.DeviceIDAlreadyExists")]
        DeviceIDAlreadyExists = 11,

        [StringValue("eSoapFaults.DeviceNameAlreadyExists")]
        DeviceNameAlreadyExists = 12,

        [StringValue("eSoapFaults.DeviceNotRegistered")]
        DeviceNotRegistered = 13,

        [StringValue("eSoapFaults.RegisterDeviceFailed")]
        RegisterDeviceFailed = 14,

        [StringValue("eSoapFaults.UnRegisterDeviceFailed")]
        UnRegisterDeviceFailed = 15,

        [StringValue("eSoapFaults.GetRegisteredDevicesForHubFailed")]
        GetRegisteredDevicesForHubFailed = 16,

        [StringValue("eSoapFaults.GetRegisteredDevicesForHubServerFailed")]
        GetRegisteredDevicesForHubServerFailed = 17,

        [StringValue("eSoapFaults.SetDeviceEventNotificationFailed")]
        SetDeviceEventNotificationFailed = 18,

        [StringValue("eSoapFaults.NoSubscriberAvailableEvents")]
        NoSubscriberAvailableEvents = 19,

        [StringValue("eSoapFaults.ParameterNotInitialized")]
        ParameterNotInitialized = 20,

        [StringValue("eSoapFaults.SiteNotRegistered")]
        SiteNotRegistered = 21,

        [StringValue("eSoapFaults.BuildingNotRegistered")]
        BuildingNotRegistered = 22,

        [StringValue("eSoapFaults.FloorNotRegistered")]
        FloorNotRegistered = 23,

        [StringValue("eSoapFaults.UpdateFirmwareStatusFailed")]
        UpdateFirmwareStatusFailed = 24,

        [StringValue("eSoapFaults.LoadDeviceTableFailed")]
        LoadDeviceTableFailed = 25,

        /// <summary>
        /// The two internal errors jump to 101 and 102, apart from the 0 to 25 run, so a new fault
        /// added after LoadDeviceTableFailed needs an explicit value to avoid landing in either
        /// block by accident.
        /// </summary>
        [StringValue("eSoapFaults.InternalConnectionError")]
        InternalConnectionError = 101,

        [StringValue("eSoapFaults.InternalDatabaseError")]
        InternalDatabaseError = 102
    }

    /// <summary>
    /// Event codes mix decimal and hex literals in one numbering: REMOTE_LOCK 20 is 0x14 and
    /// REMOTE_UNLOCK 0x15 is 21. Compare codes by value, not by how a literal is written.
    /// Declaration order is not numeric order either: TRANSACTION_FAILED 0x35 sits between 0x17 and
    /// 0x19.
    /// </summary>
    [Serializable]
    public enum eSubscriptionEvents
    {
        /// <summary>
        /// NO_EVENT is 0 and therefore default(eSubscriptionEvents).
        /// </summary>
        [StringValue("No Event")]
        NO_EVENT = 0,
        [StringValue("Device ajar")]
        DEVICE_AJAR = 3,
        [StringValue("Device ajar Clear")]
        DEVICE_AJAR_CLEAR = 4,
        [StringValue("Key error - Access denied")]
        KEY_ERROR_ACCESS_DENIED = 5,
        [StringValue("Key error - Cancel")]
        KEY_ERROR_CANCEL = 7,
        [StringValue("Key error - Others")]
        KEY_ERROR_OTHERS = 8,
        [StringValue("Low battery")]
        LOW_BATTERY = 10,
        [StringValue("Guest Key Egress")]
        GENERIC_KEY_EGRESS = 17,
        [StringValue("Latched ON (Passage status)")]
        LATCH_TOGGLE_KEYCARD = 18,
        [StringValue("Remote Lock")]
        REMOTE_LOCK = 20,
        [StringValue("Remote Unlock")]
        REMOTE_UNLOCK = 0x15,
        [StringValue("Wandering Intruder")]
        WANDERING_INTRUDER = 0x16,
        [StringValue("Standing Intruder")]
        STANDING_INTRUDER = 0x17,
        [StringValue("Transaction Failed")]
        TRANSACTION_FAILED = 0x35,
        [StringValue("Forced Door")]
        FORCED_DOOR = 0x19,
        [StringValue("Deadbolt thrown")]
        DEADBOLD_THROWN = 0x1a,
        [StringValue("Open")]
        OPEN = 0x1b,
        [StringValue("Key error - Wrong Room")]
        KEY_ERROR_WRONG_ROOM = 0x1f,
        [StringValue("Hub Firmware Version Response")]
        HUB_FIRM_VER_RES = 0x20,
        /// <summary>
        /// DEVICE_ASSIGN and DEVICE_STATUS_DATE_ERROR take 0x21 and 0x22, counting on from
        /// HUB_FIRM_VER_RES at 0x20; 0x23 and 0x24 stay unused before LOW_BATTERY_CLEAR at 0x25.
        /// </summary>
        [StringValue("Device Assign Response Following a Lock Join")]
        DEVICE_ASSIGN,
        [StringValue("Device Status Date Error")]
        DEVICE_STATUS_DATE_ERROR,
        [StringValue("Low Battery Clear or Battery Normal")]
        LOW_BATTERY_CLEAR = 0x25,
        [StringValue("Staff Ajar \"A\" timer reached")]
        STAFF_AJAR_A_TIMER_REACHED = 0x26,
        [StringValue("Staff Ajar \"B\" timer reached")]
        STAFF_AJAR_B_TIMER_REACHED = 0x27,
        [StringValue("Guest Ajar \"A\" timer reached")]
        GUEST_AJAR_A_TIMER_REACHED = 40,
        [StringValue("Guest Ajar \"B\" timer reached")]
        GUEST_AJAR_B_TIMER_REACHED = 0x29,
        [StringValue("Deadbolt resert (retracted)")]
        DEADBOLT_RETRACTED = 0x2a,
        [StringValue("VIP Ingress")]
        VIP_INGRESS = 0x2b,
        [StringValue("New Guest Key Used")]
        NEW_GUEST_KEYUSED = 0x2c,
        [StringValue("Existing Guest Key Used")]
        EXISTING_GUEST_KEYUSED = 0x2d,
        [StringValue("Staff Key Used")]
        STAFF_KEYUSED = 0x2e,
        [StringValue("New VIP Key Used")]
        NEW_VIP_KEYUSED = 0x2f,
        [StringValue("Existing VIP Key Used")]
        EXISTING_VIP_KEYUSED = 0x30,
        [StringValue("Unlatched Door")]
        UNLATCHED = 50,
        [StringValue("Door Closed")]
        DOOR_CLOSED = 0x33,
        [StringValue("Date time OK")]
        DEVICE_STATUS_DATETIME_OK = 0x34,
        [StringValue("Device status ONLINE")]
        DEVICE_STATUS_ONLINE = 0x36,
        [StringValue("Device status OFFLINE")]
        DEVICE_STATUS_OFFLINE = 0x37,
        [StringValue("Mechanical Key Override")]
        MECHANICAL_KEY_OVERRIDE = 0x38,
        [StringValue("Key Error Expired")]
        KEY_ERROR_EXPIRED = 0x42,
        [StringValue("VIP Access granted for the first time'")]
        VIP_FIRST_ACCESS = 0x43,
        [StringValue("VIP Access granted")]
        VIP_ACCESS_GRANTED = 0x44,
        [StringValue("VIP Access denied (possibly wrong room)")]
        VIP_ACCESS_DENIED = 0x45,
        [StringValue("VIP Failed to updated lock (network issue)")]
        VIP_FAILED_UPDATE_LOCK = 70,
        [StringValue("VIP Checkin failed")]
        VIP_CHECKIN_FAILED = 0x47,
        [StringValue("VIP Not in Lock")]
        VIP_NOT_IN_LIST = 0x48,
        [StringValue("VIP Access from keycard")]
        VIP_ACCESS_FROM_KEYCARD = 0x49,
        [StringValue("VIP key in lock")]
        VIP_KEY_IN_LOCK = 0x4a,
        [StringValue("Battery Door Open")]
        BatteryDoorOpen = 0x4b,
        [StringValue("Battery Door Close")]
        BatteryDoorClose = 0x4c,
        [StringValue("Magnetic Field Detected")]
        MagneticFieldDetected = 0x4d,
        [StringValue("Tamper Door Open")]
        TamperDoorOpen = 0x4e,
        [StringValue("Tamper Door Close")]
        TamperDoorClose = 0x4f,
        /// <summary>
        /// PAGING_KEY is 99. ESS_ClockIn 100 through ESS_STATUS_OFFLINE 119 form an unbroken run of
        /// twenty codes right after it.
        /// </summary>
        [StringValue("Paging Keys")]
        PAGING_KEY = 99,
        [StringValue("Clock In")]
        ESS_ClockIn = 100,
        [StringValue("Absence")]
        ESS_Absence = 101,
        [StringValue("Clock Out")]
        ESS_ClockOut = 102,
        [StringValue("Pause")]
        ESS_Pause = 103,
        [StringValue("Check-In")]
        ESS_CheckIN = 104,
        [StringValue("Check-Out")]
        ESS_CheckOUT = 105,
        [StringValue("Room Move")]
        ESS_RoomMove = 106,
        [StringValue("Extended Stay")]
        ESS_ExtendedStay = 107,
        [StringValue("Multi Media")]
        ESS_MultiMedia = 108,
        [StringValue("Electrical")]
        ESS_Electrical = 109,
        [StringValue("Room Vacant")]
        ESS_RoomVacant = 110,
        [StringValue("Room Service Pick-up")]
        ESS_RoomServicePickup = 111,
        [StringValue("Plumbing")]
        ESS_Plumbing = 112,
        [StringValue("Room Cleaned")]
        ESS_RoomCleaned = 113,
        [StringValue("Laundry Service")]
        ESS_LaundryService = 114,
        [StringValue("HVAC")]
        ESS_HVAC = 115,
        [StringValue("Room Inspected")]
        ESS_RoomInspected = 116,
        [StringValue("Generic Repair")]
        ESS_GenericRepair = 117,
        [StringValue("Secure Shift status ONLINE")]
        ESS_STATUS_ONLINE = 118,
        [StringValue("Secure Shift status OFFLINE")]
        ESS_STATUS_OFFLINE = 119,
        /// <summary>
        /// Each digital code equals its key-card counterpart plus 500.
        /// DIGITAL_KEY_ERROR_ACCESS_DENIED 0x1F9 is 505, which is 500 plus KEY_ERROR_ACCESS_DENIED
        /// 5. DIGITAL_KEY_ERROR_EXPIRED 0x236 is 566, which is 500 plus KEY_ERROR_EXPIRED 0x42
        /// (66). A new digital member keeps this pairing only if its value is worked out the same
        /// way.
        /// </summary>
        [StringValue("Digital Key error - Access denied")]
        DIGITAL_KEY_ERROR_ACCESS_DENIED = 0x1f9,
        [StringValue("Digital Key error - Cancel")]
        DIGITAL_KEY_ERROR_CANCEL = 0x1fb,
        [StringValue("Digital Key error - Others")]
        DIGITAL_KEY_ERROR_OTHERS = 0x1fc,
        [StringValue("Digital Low battery")]
        DIGITAL_LOW_BATTERY = 0x1fe,
        [StringValue("Digital Wandering Intruder")]
        DIGITAL_WANDERING_INTRUDER = 0x20a,
        [StringValue("Digital Standing Intruder")]
        DIGITAL_STANDING_INTRUDER = 0x20b,
        [StringValue("Digital Key error - Wrong Room")]
        DIGITAL_KEY_ERROR_WRONG_ROOM = 0x213,
        [StringValue("Digital New Guest Key Used")]
        DIGITAL_NEW_GUEST_KEYUSED = 0x220,
        [StringValue("Digital Existing Guest Key Used")]
        DIGITAL_EXISTING_GUEST_KEYUSED = 0x221,
        [StringValue("Digital Staff Key Used")]
        DIGITAL_STAFF_KEYUSED = 0x222,
        [StringValue("Digital Key Error Expired")]
        DIGITAL_KEY_ERROR_EXPIRED = 0x236,
        [StringValue("Guest cancel key")]
        GUEST_CANCEL_KEY = 222,
        /// <summary>
        /// HUB_STATUS_OFFLINE gets 0x2003 by counting on from this member.
        /// </summary>
        [StringValue("Hub status ONLINE")]
        HUB_STATUS_ONLINE = 0x2002,
        [StringValue("Hub status OFFLINE")]
        HUB_STATUS_OFFLINE,
        /// <summary>
        /// BlockGuests 12290, CancelCard 12289 and UnblockGuests 12291 are 0x3002, 0x3001 and
        /// 0x3003. These are the same numbers as BLOCK_GUESTS, CANCEL_CARD and UNBLOCK_GUESTS in
        /// eTRANSTYPES, so a value cast from one enum to the other lands on the matching member.
        /// </summary>
        [StringValue("BLOCK GUEST")]
        BlockGuests = 12290,
        [StringValue("CANCEL CARD")]
        CancelCard = 12289,
        [StringValue("UNBLOCK GUEST")]
        UnblockGuests = 12291,
        /// <summary>
        /// 16408 is 0x4018, which lies outside the 0x3000 transaction block.
        /// </summary>
        [StringValue("Request firmware versions")]
        RequestFirmwareVersions = 16408,
        [StringValue("Device Status Responses")]
        DeviceStatusResponses = 130,
        [StringValue("Device info")]
        Deviceinfo = 129,
        [StringValue("Hub Error")]
        HubError = 134,
        /// <summary>
        /// DeviceDeleteResponse 128, Deviceinfo 129, DeviceStatusResponses 130, HubError 134 and
        /// EventMessage 140 are declared out of numeric order; their values alone set their
        /// meaning.
        /// </summary>
        [StringValue("Device Delete Response following Device Delete Requests")]
        DeviceDeleteResponse = 128,
        [StringValue("Event Message")]
        EventMessage = 140,
        /// <summary>
        /// SUBSCRIPTION_LAST is 0xFF (255), but the digital, hub and transaction-mirroring codes
        /// are larger, so it does not mark the top of the event range.
        /// </summary>
        [StringValue("Last")]
        SUBSCRIPTION_LAST = 0xff
    }

    /// <summary>
    /// TimeSyncAndDSTTransition is 3, the bitwise OR of TimeSyncRequestOnly 1 and DSTTransitionOnly
    /// 2, although the enum has no Flags attribute.
    /// </summary>
    public enum eTimeSyncRequestType
    {
        None = 0,
        TimeSyncRequestOnly,
        DSTTransitionOnly,
        TimeSyncAndDSTTransition
    }


    /// <summary>
    /// None is 0 and the statuses follow from RESERVED 1 to NO_SHOW 5, so a field that was never
    /// set reads as None.
    /// </summary>
    public enum eReservationStatusType
    {
        None = 0,
        RESERVED,
        CANCELLED,
        CHECKED_IN,
        CHECKED_OUT,
        NO_SHOW
    }

    /// <summary>
    /// None is 0 and so the default; Set is 1.
    /// </summary>
    public enum eTimerStatus
    {
        None = 0,
        Set
    }

    /// <summary>
    /// Members have implicit values 0 to 20 in declaration order, so each number depends on its
    /// position. The StringValue holds a short code that is separate from that number.
    /// </summary>
    [Serializable]
    public enum eTokenKeyServiceTypes
    {
        [StringValue("KR")]
        TokenKeyRequest,
        [StringValue("KD")]
        TokenKeyDelete,
        [StringValue("KA")]
        TokenKeyAnswer,
        [StringValue("KM")]
        TokenKeyChangeData,
        [StringValue("KC")]
        TokenKeyRequestClone,
        [StringValue("KX")]
        TokenKeyRequestReEstablishAccessToGuest,
        [StringValue("KY")]
        TokenKeyRequestDenyAccessToGuest,
        [StringValue("KZ")]
        TokenKeyRequestCancelGuestAccessToRoom,
        [StringValue("VIP1")]
        TokenVIPKeyEncodingRequest,
        [StringValue("VIP2")]
        TokenVIPKeyReadbackRequest,
        [StringValue("VIP3")]
        TokenVIPGetKeyGUID,
        [StringValue("VIP4")]
        TokenVIPIsEncoderReady,
        [StringValue("VIP5")]
        TokenVIPResetEncoder,
        [StringValue("VIP6")]
        TokenVIPOperationRequest,
        [StringValue("VIP7")]
        TokenVIPOpEvent,
        /// <summary>
        /// TokenGenerateSecKeys and TokenUpdateDeliveredKeyStatus share the code "1", so looking up
        /// a member by its code cannot tell these two apart.
        /// </summary>
        [StringValue("1")]
        TokenGenerateSecKeys,
        [StringValue("1")]
        TokenUpdateDeliveredKeyStatus,
        /// <summary>
        /// These three members carry no StringValue.
        /// </summary>
        TokenSendKey2StaffMobileDevice,
        TokenCreateStaffRemoveInfo,
        TokenGetTransactionStatusHistory,
        /// <summary>
        /// TokenKeyUnknown is the last member, with value 20 and code "@@".
        /// </summary>
        [StringValue("@@")]
        TokenKeyUnknown
    }

    /// <summary>
    /// INITIATED is 0 and so also the default; a field of this type that no code has set yet reads
    /// as INITIATED, not IDLE.
    /// </summary>
    public enum eThreadPoolCallbackStates
    {
        [StringValue("eThreadPoolCallbackStates.INITIATED")]
        INITIATED = 0,

        [StringValue("eThreadPoolCallbackStates.IDLE")]
        IDLE = 1,

        [StringValue("eThreadPoolCallbackStates.BUSY")]
        BUSY = 2,

        [StringValue("eThreadPoolCallbackStates.DISPOSED")]
        DISPOSED = 3
    };

}
