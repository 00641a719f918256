/*
 * Holds enumerations of numeric codes, most tagged with a StringValue attribute from
 * Symelor.Framework.Toolbox that attaches a fixed string to each member. Some enums line up their
 * number ranges with each other: eTransactionStatusCompleted reuses the exact numbers of the
 * matching eTransactionStatus members, while eTransactionStatusMain starts at 1000, above every
 * transaction status. Changing an explicit value, or inserting a member before an implicitly
 * numbered one, changes the number behind a name, so a number kept elsewhere under the old layout
 * no longer matches it. There are no methods or shared state, only type declarations.
 */
using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{

    #region Enums

    [Serializable]
    public enum eUserRole
    {
        /// <summary>
        /// None is 0, so a field or array slot of this type that was never set reads as None rather
        /// than as a real role.
        /// </summary>
        None = 0,
        Admin = 1,
        User = 2
    };

    /// <summary>
    /// None = 0 is again the default, so a record whose type was never assigned is not taken for a
    /// request or a device transaction.
    /// </summary>
    public enum eTransactionDBType
    {
        None = 0,
        TransactionRequest = 1,
        TransactionDevice = 2,
    }

    /// <summary>
    /// Only MHAL_ACK is numbered; MHAL_NAK takes the next value, 1.
    /// </summary>
    public enum e_ack
    {
        MHAL_ACK = 0,
        MHAL_NAK
    }

    /// <summary>
    /// MHAL_STOP is 0 and so is what an unset value of this type holds.
    /// </summary>
    public enum e_flowCtl
    {
        MHAL_STOP = 0,
        MHAL_CONT = 1,
    }

    public enum eWebPage
    {
        NONE = 0,
        SELECT_WIRELESS_DOOR = 1,
    }

    /// <summary>
    /// Values run without a gap from 0 to 28 and then jump to 100, so adding a member at 29 keeps
    /// the run unbroken. Each StringValue has the form "eTransactionStatus." plus a label. Those
    /// labels mostly match the member name, but not always. Numbers here must stay as they are,
    /// because eTransactionStatusCompleted mirrors them value for value.
    /// </summary>
    public enum eTransactionStatus
    {
        [StringValue("eTransactionStatus.None")]
        None = 0,
        [StringValue("eTransactionStatus.Success")]
        Success = 1,
        [StringValue("eTransactionStatus.Failed")]
        Failed = 2,
        [StringValue("eTransactionStatus.Created")]
        Created = 3,
        [StringValue("eTransactionStatus.Pending")]
        Pending = 4,
        [StringValue("eTransactionStatus.Pending2Messenger")]
        Pending2Messenger = 5,
        [StringValue("eTransactionStatus.Pending2Hub")]
        Pending2Hub = 6,
        [StringValue("eTransactionStatus.Pending2Lock")]
        Pending2Lock = 7,
        [StringValue("eTransactionStatus.Pending2SubPub")]
        Pending2SubPub = 8,
        [StringValue("eTransactionStatus.Cancelled")]
        Cancelled = 9,
        [StringValue("eTransactionStatus.AccessDenied")]
        AccessDenied = 10,
        [StringValue("eTransactionStatus.Unable2Deliver")]
        Unable2Deliver = 11,
        [StringValue("eTransactionStatus.NotRespond")]
        NotRespond = 12,
        [StringValue("eTransactionStatus.TimeOut")]
        TimeOut = 13,
        [StringValue("eTransactionStatus.TooLateSuccess")]
        TooLateSuccess = 14,
        [StringValue("eTransactionStatus.TooLateError")]
        TooLateError = 15,
        [StringValue("eTransactionStatus.Completed")]
        Completed = 16,
        [StringValue("eTransactionStatus.Pending4GracePeriod")]
        Pending4GracePeriod = 17,
        [StringValue("eTransactionStatus.NeedConfirm")]
        NeedConfirm = 18,
        [StringValue("eTransactionStatus.NotSupported")]
        NotSupported = 19,              // SYMELOR_ATLAS

        [StringValue("eTransactionStatus.Queued")]		// VIP_QUEUED_STATUS
        Queued = 20,
        [StringValue("eTransactionStatus.CancelledWrongLockModel")]
        CancelledWrongLockModel = 21,		// VIP_CANCELLED_WRONGLOCKMODEL
        /// <summary>
        /// The attached string drops the Failed prefix: FailedTXFailure carries
        /// "eTransactionStatus.TXFailure", and the next two members do the same with LowBatt and
        /// Rejected. A member's string cannot be built from its name alone.
        /// </summary>
        [StringValue("eTransactionStatus.TXFailure")]			// SYMELOR_ATLAS
        FailedTXFailure = 22,               //FAILED_TXFAILURE
        [StringValue("eTransactionStatus.LowBatt")]			// SYMELOR_ATLAS
        FailedLowBatt = 23,                 // FAILED_LOWBATT
        [StringValue("eTransactionStatus.Rejected")]			// SYMELOR_ATLAS
        FailedRejected = 24,                 // FAILED_REJECTED
        [StringValue("eTransactionStatus.FailedDeviceOffline")]			// SYMELOR_ATLAS
        FailedDeviceOffline = 25,
        [StringValue("eTransactionStatus.FailedDeviceNotInService")]			// SYMELOR_ATLAS
        FailedDeviceNotInService = 26,
        /// <summary>
        /// Gateway handshakes from the configuring client: a request the gateway has taken, and
        /// one it answers at once.
        /// </summary>
        [StringValue("eTransactionStatus.eRequestReceived")]
        eRequestReceived = 27,
        /// <summary>
        /// 28 ends the unbroken run. The member after it is 100, so 29 to 99 have no name in this
        /// enum.
        /// </summary>
        [StringValue("eTransactionStatus.eImmediateResponse")]
        eImmediateResponse = 28,

        // 3rd party integration
        [StringValue("eTransactionStatus.Pending2PMS")]
        Pending2PMS = 100,
    }

    // Extended Transaction Status
    public enum eTransactionStatusCompleted
    {
        /// <summary>
        /// Each member has the same number as the eTransactionStatus member of the same name. A
        /// cast through int therefore keeps the name: eTransactionStatus.TimeOut (13) becomes
        /// eTransactionStatusCompleted.TimeOut. A status with no counterpart here, such as
        /// Pending2Hub (6), casts to a value 6 that has no name, and Enum.IsDefined returns false
        /// for it. The same holds for Created, Queued, the other pending states, NeedConfirm, the
        /// device-offline failures, the two gateway handshakes and Pending2PMS.
        /// </summary>
        None = 0,
        Success = 1,
        Failed = 2,
        Cancelled = 9,
        AccessDenied = 10,
        Unable2Deliver = 11,
        NotRespond = 12,
        TimeOut = 13,
        TooLateSuccess = 14,
        TooLateError = 15,
        Completed = 16,
        /// <summary>
        /// 17 and 18 are skipped because Pending4GracePeriod and NeedConfirm are not end states in
        /// the shown list. 20 (Queued) is skipped for the same reason.
        /// </summary>
        NotSupported = 19,				// SYMELOR_ATLAS

        CancelledWrongLockModel = 21,		// VIP_CANCELLED_WRONGLOCKMODEL
        FailedTXFailure = 22,               //FAILED_TXFAILURE
        FailedLowBatt = 23,                 // FAILED_LOWBATT
        /// <summary>
        /// This is the highest member, 24. FailedDeviceOffline (25) and FailedDeviceNotInService
        /// (26) from eTransactionStatus have no counterpart here.
        /// </summary>
        FailedRejected = 24                 // FAILED_REJECTED
    }

    /// <summary>
    /// Numbering starts at 1000, above every eTransactionStatus value (the highest is 100). A
    /// grouping such as Pending (1002) can therefore never equal a single status such as
    /// eTransactionStatus.Pending (4). No member is 0, so an unset value of this type reads as 0
    /// and has no name.
    /// </summary>
    public enum eTransactionStatusMain
    {
        [StringValue("eTransactionStatusMain.All")]
        All = 1000,
        [StringValue("eTransactionStatusMain.Completed")]
        Completed = 1001,
        [StringValue("eTransactionStatusMain.Pending")]
        Pending = 1002,
        [StringValue("eTransactionStatusMain.Error")]
        Error = 1003,
        [StringValue("eTransactionStatusMain.Other")]
        Other = 1004
    }

    /// <summary>
    /// None is 99, not 0. An unset eWSFunctions therefore reads as CreateNewBooking (0), not as
    /// None. Any code that needs "no function" must assign None explicitly.
    /// </summary>
    [Serializable]
    public enum eWSFunctions
    {
        [StringValue("Service request for CreateNewBooking.")]
        CreateNewBooking = 0,
        [StringValue("Service request for AddSharedGuest.")]
        AddSharedGuest = 1,
        [StringValue("Service request for MakeDuplicateKey.")]
        MakeDuplicateKey = 2,
        [StringValue("Service request for ChangeKeyAccess")]
        ChangeKeyAccess = 3,
        [StringValue("Service request for MakeUnassignedBooking")]
        MakeUnassignedBooking = 4,
        [StringValue("Service request for ChangeGuestAccess")]
        ChangeGuestAccess = 5,
        [StringValue("Service request for AddGuestAccess")]
        AddGuestAccess = 6,
        [StringValue("Service request for DenyAccessToGuest")]
        DenyAccessToGuest = 7,
        [StringValue("Service request for ReEstablishAccessToGuest")]
        ReEstablishAccessToGuest = 8,
        [StringValue("Service request for ExtendCheckOut")]
        ExtendCheckOut = 9,
        [StringValue("Service request for CheckOutGuest")]
        CheckOutGuest = 10,
        [StringValue("Service request for CancelGuestAccessToRoom")]
        CancelGuestAccessToRoom = 11,
        [StringValue("Service request for CreateOneShotKey")]
        CreateOneShotKey = 12,
        [StringValue("Service request for CancelGuestMobileAccessToRoom")]
        CancelGuestMobileAccessToRoom = 13,
        [StringValue("Service request for CommunityModifyAccess")]
        CommunityModifyAccess = 14,

        //Residence
        [StringValue("Service request for CreateResidentKey")]
        CreateResidentKey = 15,
        /// <summary>
        /// The residence, staff and vendor members continue the run from 15 to 22.
        /// </summary>
        [StringValue("Service request for CheckOutResident")]
        CheckOutResident = 16,
        [StringValue("Service request for CheckOutAllResidents")]
        CheckOutAllResidents = 17,
        [StringValue("Service request for DeleteResidentMobileKey")]
        DeleteResidentMobileKey = 18,

        //Employee
        [StringValue("Service request for CreateStaffKey")]
        CreateStaffKey = 19,
        [StringValue("Service request for CreateVendorKey")]
        CreateVendorKey = 20,
        [StringValue("Service request for DeleteStaffMobileKey")]
        DeleteStaffMobileKey = 21,
        [StringValue("Service request for DeleteVendorMobileKey")]
        DeleteVendorMobileKey = 22,

        //VIP
        [StringValue("Service request for CreateVIPKeycard.")]
        VIPCreateKeycard = 30,
        [StringValue("Service request for GetVIPNumberFromKey.")]
        VIPReadbackKey = 31,
        [StringValue("Service request for GetKeycardGUID.")]
        VIPGetKeycardGUID = 32,
        [StringValue("Request for Encoder Ready.")]
        VIPIsEncoderReady = 33,
        [StringValue("Service request to Reset Encoder.")]
        VIPResetEncoder = 34,
        [StringValue("Get Status Notification Ext Request.")]
        GetStatusNotificationExtRequest = 35,
        [StringValue("VIP Post-Checkin Process Request")]
        VIPPostCheckINProcessRequest = 36,

        //Secured keys request
        [StringValue("Secured Keys Generation")]
        SecuredKeydsProcessRequest = 37,
        [StringValue("Update Keys Generation request")]
        UpdateDeliveredKeyStatus = 38,

        //3rd Party integration
        [StringValue("Create staff info entry in Databaseand send key to staff")]
        SendKey2StaffMobileDevice = 39,
        [StringValue("Create staff info entry in Database")]
        CreateStaffRemoveInfo = 40,
        [StringValue("Get transaction status history")]
        GetTransactionStatusHistory = 41,

        //Other
        [StringValue("Service request undefined.")]
        None = 99
    };

    /// <summary>
    /// Values are explicit and sparse: 5, 17, 32 to 34, 36, 38 to 85, then 114 to 125. The members
    /// are not listed in numeric order. Their numbers, not their positions, decide what each one
    /// means.
    /// </summary>
    public enum eWirelessCommandType
    {
        [StringValue("eWirelessCommandType.None")]
        None = 0,
        [StringValue("eWirelessCommandType.FirmwareUpgrade")]
        FirmwareUpgrade = 5,
        [StringValue("eWirelessCommandType.LockIdentification")]
        LockIdentification = 17,
        [StringValue("eWirelessCommandType.GatewayRouterIdentification")]
        GatewayRouterIdentification = 32,
        [StringValue("eWirelessCommandType.GatewayRouterStatus")]
        GatewayRouterStatus = 33,
        [StringValue("eWirelessCommandType.ZigbeeNetworkTopology")]
        ZigbeeNetworkTopology = 34,
        [StringValue("eWirelessCommandType.LockEvent")]
        LockEvent = 36,
        [StringValue("eWirelessCommandType.LockUpdateProgress")]
        LockUpdateProgress = 38,
        [StringValue("eWirelessCommandType.TimeSynchRequest")]
        TimeSynchRequest = 39,
        [StringValue("eWirelessCommandType.TransactionResponse")]
        TransactionResponse = 40,
        [StringValue("eWirelessCommandType.RFState")]
        RFState = 41,
        [StringValue("eWirelessCommandType.LockStatus")]
        LockStatus = 42,
        /// <summary>
        /// ZACRequest carries a bare "ZACRequest" string without the "eWirelessCommandType." prefix
        /// that most members use.
        /// </summary>
        [StringValue("ZACRequest")]
        ZACRequest = 43,
        [StringValue("eWirelessCommandType.EmergencySystemLockdown")]
        EmergencySystemLockdown = 44,
        [StringValue("eWirelessCommandType.EmergencySystemPassage")]
        EmergencySystemPassage = 45,
        [StringValue("eWirelessCommandType.EmergencyNormal")]
        EmergencyNormal = 46,
        [StringValue("eWirelessCommandType.RemoteUnlock")]
        RemoteUnlock = 47,
        [StringValue("eWirelessCommandType.RemotePageDoor")]
        RemotePageDoor = 48,
        [StringValue("eWirelessCommandType.RemotePassage")]
        RemotePassage = 49,
        [StringValue("eWirelessCommandType.RemoteLockdown")]
        RemoteLockdown = 50,
        [StringValue("eWirelessCommandType.CancelPassageLockDown")]
        CancelPassageLockDown = 51,
        [StringValue("eWirelessCommandType.JoinModeON")]
        JoinModeON = 52,
        [StringValue("eWirelessCommandType.JoinModeOFF")]
        JoinModeOFF = 53,
        [StringValue("eWirelessCommandType.NetworkDestroy")]
        NetworkDestroy = 54,
        [StringValue("eWirelessCommandType.AuditLock")]
        AuditLock = 55,
        [StringValue("eWirelessCommandType.ResetToFactory")]
        ResetToFactory = 56,
        [StringValue("eWirelessCommandType.GetLockStatus")]
        GetLockStatus = 57,
        [StringValue("eWirelessCommandType.RebootGateway")]
        RebootGateway = 58,
        [StringValue("eWirelessCommandType.RebootRouters")]
        RebootRouters = 59,
        [StringValue("eWirelessCommandType.SendTimeSynch")]
        SendTimeSynch = 60,
        [StringValue("eWirelessCommandType.ProgramLock")]
        ProgramLock = 61,
        [StringValue("eWirelessCommandType.OutOfService")]
        OutOfService = 62,
        [StringValue("eWirelessCommandType.RequestIdentityGateway")]
        RequestIdentityGateway = 63,
        [StringValue("eWirelessCommandType.RequestIdentityRouters")]
        RequestIdentityRouters = 64,
        [StringValue("eWirelessCommandType.RequestIdentityLocks")]
        RequestIdentityLocks = 65,
        [StringValue("eWirelessCommandType.RequestIdentityAll")]
        RequestIdentityAll = 66,
        [StringValue("eWirelessCommandType.RequestStatusGateway")]
        RequestStatusGateway = 67,
        [StringValue("eWirelessCommandType.RequestStatusRouters")]
        RequestStatusRouters = 68,
        [StringValue("eWirelessCommandType.RequestStatusLocks")]
        RequestStatusLocks = 69,
        [StringValue("eWirelessCommandType.RequestStatusAll")]
        RequestStatusAll = 70,
        [StringValue("eWirelessCommandType.RequestRSSI")]
        RequestRSSI = 71,
        [StringValue("eWirelessCommandType.RequestIdentityStatusRSSI")]
        RequestIdentityStatusRSSI = 72,
        [StringValue("eWirelessCommandType.RequestLockProgrammingReadyStatus")]
        RequestLockProgrammingReadyStatus = 73,
        [StringValue("A requests for register the lock in eCodeWireless system.  Only stores the reference to a site/door association in the table Device without ")]
        RequestRegisterLock = 74,
        [StringValue("A request for un-register the lock in eCodeWireless system.  Only stores the reference to a site/door association in the table Device without ")]
        RequestUnRegisterLock = 75,
        [StringValue("A request for generating a ZAC number for a specific combination of SiteID, DoorID and DeviceID (which one is the best???) in eCodeWireless system.  Only stores the reference to a site/door association in the table Device without ")]
        RequestGenerateZAC = 76,
        [StringValue("A requests for Cancel Access Code for a specific combination of SiteID, DoorID and DeviceID (which one is the best???) in eCodeWireless system.  Only stores the reference to a site/door association in the table Device without ")]
        RequestCancelCode = 77,
        /// <summary>
        /// This member sits between 77 and 78 in the listing but holds 85, the next free number
        /// after Idle12Hour (84). Moving it elsewhere in the list changes nothing.
        /// </summary>
        [StringValue("A request for cancelling a 950 temporary card in all specified devices")]
        RequestCancelTemporaryCard = 85,
        [StringValue("Gateway Connection Status online/offline")]
        GatewayConnectionStatus = 78,
        [StringValue("Lock Connection Status online/offline")]
        LockConnectionStatus = 79,
        [StringValue("Miscellaneous Request for timesync and download ready status")]
        MiscellaneousRequest = 80,
        [StringValue("Extended Stay")]
        RequestExtendStay = 81,
        [StringValue("eWirelessCommandType.ReenableJoinButton")]
        ReenableJoinButton = 82,
        [StringValue("Loop back")]
        LoopBack = 83,
        [StringValue("Idle 12 hour")]
        Idle12Hour = 84,
        /// <summary>
        /// 114 leaves 86 to 113 without a member. The members at 115 to 125 below continue upward
        /// from here.
        /// </summary>
        [StringValue("eWirelessCommandType.ChangeZigbeeChannel")]
        ChangeZigbeeChannel = 114,

        // The names the door, door group and gateway commands of the client library use.
        eAudit = AuditLock,
        /// <summary>
        /// Each alias in this block shares its number with the member it names, so eAudit and
        /// AuditLock are both 55. Consequences: a switch cannot have case labels for both names
        /// (they are the same constant, which fails to compile); ToString and Enum.GetName may
        /// return either name for 55; and the aliases carry no StringValue attribute of their own.
        /// </summary>
        eOutOfService = OutOfService,
        ePage = RemotePageDoor,
        eUnlock = RemoteUnlock,
        eEnableLockDown = RemoteLockdown,
        eDisableLockdown = CancelPassageLockDown,
        eIdentify = RequestIdentityLocks,
        eRefreshStatus = RequestStatusLocks,
        eSyncClock = SendTimeSynch,
        ControlCommand_JoinOn = JoinModeON,
        ControlCommand_SetZigbeeChannel = ChangeZigbeeChannel,
        /// <summary>
        /// Numbering resumes at 115, one past ChangeZigbeeChannel (114).
        /// </summary>
        [StringValue("eWirelessCommandType.Lock")]
        eLock = 115,
        [StringValue("eWirelessCommandType.Pulse")]
        ePulse = 116,
        [StringValue("eWirelessCommandType.Sync")]
        eSync = 117,
        [StringValue("eWirelessCommandType.DownloadAllPackages")]
        DownloadAllPackages = 118,
        [StringValue("eWirelessCommandType.GetDoorGroupDoorStatus")]
        GetDoorGroupDoorStatus = 119,
        /// <summary>
        /// The ControlCommand_ members carry strings without the ControlCommand_ part: this one is
        /// "eWirelessCommandType.DirectTimeSync", not its member name.
        /// </summary>
        [StringValue("eWirelessCommandType.DirectTimeSync")]
        ControlCommand_DirectTimeSync = 120,
        [StringValue("eWirelessCommandType.FetchLastAuditsCommand")]
        ControlCommand_FetchLastAuditsCommand = 121,
        [StringValue("eWirelessCommandType.ClearFirmware")]
        ControlCommand_ClearFirmware = 122,
        [StringValue("eWirelessCommandType.BiometricEnroll")]
        ControlCommand_BiometricEnroll = 123,
        [StringValue("eWirelessCommandType.BiometricVerify")]
        ControlCommand_BiometricVerify = 124,
        [StringValue("eWirelessCommandType.BiometricMultiSync")]
        ControlCommand_BiometricMultiSync = 125,
    };

    /// <summary>
    /// Each member is a single bit, chN equal to 1 &lt;&lt; N. For example, ch11 is 0x800 = 2048 =
    /// 2^11 and ch25 is 0x02000000 = 2^25. Channels can be combined with bitwise OR. The enum has
    /// no [Flags] attribute, so ToString on a combination such as ch11 | ch12 (0x1800) prints the
    /// number 6144 instead of the two names.
    /// </summary>
    public enum eZigbeeChannelMasks
    {
        [StringValue("eZigbeeChannelMasks.None")]
        None = 0,
        [StringValue("eZigbeeChannelMasks.ch11")]
        ch11 = 0x00000800,
        [StringValue("eZigbeeChannelMasks.ch12")]
        ch12 = 0x00001000,
        [StringValue("eZigbeeChannelMasks.ch13")]
        ch13 = 0x00002000,
        [StringValue("eZigbeeChannelMasks.ch14")]
        ch14 = 0x00004000,
        [StringValue("eZigbeeChannelMasks.ch15")]
        ch15 = 0x00008000,
        [StringValue("eZigbeeChannelMasks.ch16")]
        ch16 = 0x00010000,
        [StringValue("eZigbeeChannelMasks.ch17")]
        ch17 = 0x00020000,
        [StringValue("eZigbeeChannelMasks.ch18")]
        ch18 = 0x00040000,
        [StringValue("eZigbeeChannelMasks.ch19")]
        ch19 = 0x00080000,
        [StringValue("eZigbeeChannelMasks.ch20")]
        ch20 = 0x00100000,
        [StringValue("eZigbeeChannelMasks.ch21")]
        ch21 = 0x00200000,
        [StringValue("eZigbeeChannelMasks.ch22")]
        ch22 = 0x00400000,
        [StringValue("eZigbeeChannelMasks.ch23")]
        ch23 = 0x00800000,
        [StringValue("eZigbeeChannelMasks.ch24")]
        ch24 = 0x01000000,
        [StringValue("eZigbeeChannelMasks.ch25")]
        ch25 = 0x02000000,
        /// <summary>
        /// All sets bits 11 through 25, which is every channel member above. 0x04000000 - 0x800 =
        /// 0x03FFF800, and testing (All &amp; chN) != 0 holds for each of the fifteen channels.
        /// </summary>
        [StringValue("eZigbeeChannelMasks.All")]
        All = 0x03FFF800,
    };

    /// <summary>
    /// Numbers are implicit, from EPlex = 0 to Norravio = 5. Inserting or reordering a member shifts
    /// every value after it.
    /// </summary>
    public enum eWirelessTechnology
    {
        EPlex = 0,
        Messenger,
        Oracode,
        Atlas,
        IPEncoder,
        Norravio,
        /// <summary>
        /// Zigbee has no explicit number and follows Norravio, so it is 6.
        /// </summary>
        Zigbee
    }

    /// <summary>
    /// Operation codes are hexadecimal values in the 0x4000 block. Digits that look decimal are
    /// still hex, so neighbouring codes in the listing can be more than one apart.
    /// </summary>
    public enum eTransOperationType
    {
        [StringValue("No Operation Type")]
        NO_OPERATION_TYPE = 0,
        [StringValue("Cancel Card")]
        OPERATION_CANCEL_CARD = 0x4001,

        [StringValue("Block Guests")]
        OPERATION_BLOCK_GUESTS = 0x4002,
        [StringValue("Unblock Guests")]
        OPERATION_UNBLOCK_GUESTS = 0x4003,
        [StringValue("Block Staff")]
        OPERATION_BLOCK_STAFF = 0x4004,
        [StringValue("Unblock Staff")]
        OPERATION_UNBLOCK_STAFF = 0x4005,
        [StringValue("Cancel Guests")]
        OPERATION_CANCEL_GUESTS = 0x4006,
        [StringValue("Block Group of Staff")]
        OPERATION_BLOCK_GROUP_STAFF = 0x4007,
        [StringValue("Unblock Group of Staff")]
        OPERATION_UNBLOCK_GROUP_STAFF = 0x4008,
        /// <summary>
        /// 0x4009 is 16393 and 0x4010 is 16400. The codes 0x400A to 0x400F between them have no
        /// member.
        /// </summary>
        [StringValue("ELO key - ON")]
        OPERATION_ELO_KEY_ON = 0x4009,
        [StringValue("ELO key -OFF")]
        OPERATION_ELO_KEY_OFF = 0x4010,
        [StringValue("Passage Default - Latch Lock")]
        OPERATION_PASSAGE_DEFAULT_LATCH = 0x4011,
        [StringValue("Passage Always - Unlatch Lock")]
        OPERATION_PASSAGE_ALWAYS_UNLATCH = 0x4012,
        /// <summary>
        /// 0x4013 has no member. Extend Guest Stay follows 0x4012 directly at 0x4014.
        /// </summary>
        [StringValue("Extend Guest Stay")]
        OPERATION_EXTENDED_GUEST_STAY = 0x4014,
        [StringValue("Interrogation request")]
        OPERATION_INTEROGATION_REQUEST = 0x4015,
        [StringValue("Adjust DST")]
        OPERATION_ADJUST_DST = 0x4016,
        [StringValue("Adjust Lock Time")]
        OPERATION_ADJUST_LOCK_TIME = 0x4017,
        [StringValue("Request firmware versions")]
        OPERATION_REQUEST_FIRMWARE_VERSION = 0x4018,
        [StringValue("Send new firmware to ARM")]
        OPERATION_SEND_NEW_FIRMWARE_TO_ARM = 0x4019,
        /// <summary>
        /// 0x4019 is followed by 0x4020, so 0x401A to 0x401F have no member in this enum.
        /// </summary>
        [StringValue("Send new firmware to AVR")]
        OPERATION_SEND_NEW_FIRMWARE_TO_AVR = 0x4020,
        [StringValue("Send new firmware to Z-Pro Stack")]
        OPERATION_SEND_NEW_FIRMWARE_TO_ZPRO_STACK = 0x4021,

        [StringValue("Change wake up interval")]
        OPERATION_CHANGE_WAKE_UP_INTERVAL = 0x4022,
        [StringValue("Send RF On to a list of hubs")]
        OPERATION_SEND_RF_ON_TO_LIST_OF_HUBS = 0x4023,
        [StringValue("Send RF Off to a list of hubs")]
        OPERATION_SEND_RF_OFF_TO_LIST_OF_HUBS = 0x4024,
        [StringValue("Send Change Room Key")]
        OPERATION_CHANGE_ROOM = 0x4025,
        [StringValue("Send Resequence Key")]
        OPERATION_SEND_RESEQUENCE_KEY = 0x4026,
        [StringValue("Lathc/Unlatch lock - toggle")]
        OPERATION_LATCH_UNLATCH_TOGGLE = 0x4027,
        [StringValue("ELO - toggle")]
        OPERATION_ELO_TOGGLE = 0x4028,

        //Oracode related
        [StringValue("Send All HUB firmware")]
        OPERATION_SND_ALL_HUB_FIRMWARE = 0x4029,
        [StringValue("Send All LOCK firmware")]
        OPERATION_SND_ALL_LOCK_FIRMWARE = 0x4030,
        [StringValue("Request Hub Stats info")]
        OPERATION_REQUEST_HUB_STATS = 0x4031,


        //Oracode VIP
        [StringValue("Send Add VIP Key")]
        OPERATION_REQUEST_SND_ADD_VIP_KEY = 0x4032,
        [StringValue("Send Update VIP Key")]
        OPERATION_REQUEST_SND_UPDATE_VIP_KEY = 0x4033,
        [StringValue("Send Delete VIP Key")]
        OPERATION_REQUEST_SND_DELETE_VIP_KEY = 0x4034,
        [StringValue("Send Set Floor Lockdown")]
        OPERATION_SND_SET_FLOOR_LOCKDOWN = 0x4035,
        [StringValue("Send Get Floor Lockdown")]
        OPERATION_SND_GET_FLOOR_LOCKDOWN_STATUS = 0x4036,
        [StringValue("Send Update Elevator Mask")]
        OPERATION_SND_CHANGE_ELEVATOR_MASK = 0x4037,

        /// <summary>
        /// UNDEFINED is 6, outside the 0x4000 block and listed last, though its number is the
        /// second smallest. It is not 0, so an unset value of this type reads as NO_OPERATION_TYPE,
        /// not UNDEFINED.
        /// </summary>
        [StringValue("undefined")]
        UNDEFINED = 0x0006
    }

    #endregion Enums
}
