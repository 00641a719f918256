using Symelor.Framework.Toolbox;
using Microsoft.Win32;
using System;
using System.Runtime.CompilerServices;
using System.Threading;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region Global Enums

    /// <summary>
    /// The members count up from 0 in the order written, so a new monitor channel must be added
    /// just before NONE to keep the other values as they are.
    /// </summary>
    [Serializable]
    public enum eHUBSERVICE2MONITOR
    {
        HUBSERVICE2MONITOR_HUB2HUBMGRMESSAGE = 0,
        HUBSERVICE2MONITOR_HUBMGR2HUBMESSAGE,
        HUBSERVICE2MONITOR_HUB2HUBMGRQUEUEINFO,
        HUBSERVICE2MONITOR_HUBMGR2HUBQUEUEINFO,
        HUBSERVICE2MONITOR_GATEWAY2MESSENGER,
        HUBSERVICE2MONITOR_MESSENGER2GATEWAY,
        HUBSERVICE2MONITOR_GATEWAY2MESSENGERQUEUEINFO,
        HUBSERVICE2MONITOR_MESSENGER2GATEWAYQUEUEINFO,
        HUBSERVICE2MONITOR_MICROSPMSINTERFACE_TO_TRANS,
        HUBSERVICE2MONITOR_MICROSPMSINTERFACE_FROM_TRANS,
        HUBSERVICE2MONITOR_SAFLOKPMSINTERFACE_TO_TRANS,
        HUBSERVICE2MONITOR_SAFLOKPMSINTERFACE_FROM_TRANS,
        HUBSERVICE2MONITOR_SAFLOKPMSINTERFACE_CONNECTION_INFO,
        HUBSERVICE2MONITOR_SAFLOKPMSINTERFACE_IRSERROR,
        HUBSERVICE2MONITOR_SAFLOKPMSINTERFACE_WSERROR,
        HUBSERVICE2MONITOR_LENS_CONNECTION_STATUS_INFO,
        HUBSERVICE2MONITOR_NONE
    }

    /// <summary>
    /// The masks are single bits and can be ORed together; for example Ajar | Egress gives 10.
    /// </summary>
    public enum eHUBMasks
    {
        [StringValue("Ajar")] MHAL_MASK_EVENT_AJAR = 8,
        [StringValue("Lock")] MHAL_MASK_EVENT_LOCK = 4,
        [StringValue("Egress")] MHAL_MASK_EVENT_EGRESS = 2
    }

    /// <summary>
    /// The flags are powers of two, so several commissioning options can be set in one value; for
    /// example encrypted TCP together with an immediate reboot is 0x0C.
    /// </summary>
    public enum eMHAL_COMMISSIONING_FLAGS
    {      
        [StringValue("Disable USB CDC CLI")] MHAL_DISABLE_CLI = 1,
        [StringValue("Ignore")] MHAL_IGNORE_RECOMMISSION = 2,
        [StringValue("Encrypt TCP")] MHAL_ENCRYPT_TCP = 4,
        [StringValue("Reboot Immediately")] MHAL_REBOOT_IMMEDIATELY = 8,
        [StringValue("Pan and Channel")] MHAL_ZB_USE_FORM = 0x10,
        [StringValue("use extended PAN ID")] MHAL_ZB_SCAN_FORM_EXTID = 0x20     
    }

    /// <summary>
    /// These match the Ajar and Egress bits in eHUBMasks, 8 and 2, and have no Lock bit, so a lock
    /// event cannot be shown in this mask.
    /// </summary>
    public enum eHubEventMasks
    {
        None = 0,
        EventAjar = 8,
        EventEgress = 2
    }

    #region 1.5 Messages
    /// <summary>
    /// None is 0, so a language that was never set reads as None rather than as English.
    /// </summary>
    [Serializable]
    public enum eLanguages
    {
        None = 0,
        English,
        French,
        Chinese,
        Spanish
    }

    public enum eHUBSTATUS
    {
        /// <summary>
        /// The values run from 0 to 5 in the same order as eGatewayStatus, except that here 0 is
        /// online, while in eGatewayStatus 0 is offline and 1 is online.
        /// </summary>
        [StringValue("HUB Status Alive")] HUB_STS_ONLINE = 0,            //Connected and has network connection
        [StringValue("HUB Status Not Responding")] HUB_STS_OFFLINE = 1,  //Connected and ping by alive message is not responding 
        [StringValue("HUB Commissioning Pending")] HUBSTS_COMMISSIONING_PENDING = 2,
        [StringValue("HUB Status Unknown")] HUBSTS_UNKNOWN = 3,
        [StringValue("HUB Not Registered")] HUBSTS_NOT_REGISTERED = 4,
        [StringValue("HUB IP Address Different")] HUBSTS_IP_DIFFERENT = 5,
    }

    [Serializable]
    public enum eDeviceStatus
    {
        /// <summary>
        /// Online is 32 rather than the next number, so the status cannot be used as an index into
        /// an array, and the value must be kept as it is because eLockDeviceStatus uses the same
        /// numbers.
        /// </summary>
        [StringValue("eDeviceStatus.LockOnline")] LockOnline = 32,
        [StringValue("eDeviceStatus.LockNotInService")] LockNotInService = 1,
        [StringValue("eDeviceStatus.LockOffline")] LockOffline = 0
    }

    [Serializable]
    public enum eLockDeviceStatus
    {
        /// <summary>
        /// The values match eDeviceStatus, 32 and 0, so a status can be cast between the two enums
        /// without change; Not In Service has no member here.
        /// </summary>
        [StringValue("Online")] LockOnline = 32,
        [StringValue("Offline")] LockOffline = 0
    }

    public enum eHubRFStatus
    {
        [StringValue("eHubRFStatus.RF_OFF")] RF_OFF = 0,
        [StringValue("eHubRFStatus.RF_ON")] RF_ON = 1,
        [StringValue("eHubRFStatus.Permit_Join")] Permit_Join = 2
    }

    #endregion

    #region Hub
    /// <summary>
    /// Each value is a single bit, except NONE, so several updates can be ORed into one value; for
    /// example ROUTER | LOCK460i is 0x0011.
    /// </summary>
    public enum eFirwareUpdateFlag
    {
        NONE = 0,
        ROUTER = 0x0001,
        RF_AVR = 0x0002,
        RF_AVR_BOOT = 0x0004,
        RF_EMBER = 0x0008,
        LOCK460i = 0x0010,
        LOCK460i_BOOT = 0x0020,
        FW_TYPE_LOCK_CONFIG_DATA = 0x0040,
        LOCK660i = 0x0080,
        LOCK660i_BOOT = 0x0100,
        /// <summary>
        /// 0x0200 to 0x1000 are held back and carry no update, so new image flags should use these
        /// bits before the option bits.
        /// </summary>
        not_use_0x0200 = 0x0200,
        not_use_0x0400 = 0x0400,
        not_use_0x0800 = 0x0800,
        not_use_0x1000 = 0x1000,
        /// <summary>
        /// 0x2000 and 0x4000 change how a run is carried out rather than picking an image; ALL
        /// takes the top bit and is a separate flag, not the OR of the flags below it.
        /// </summary>
        Option_UpdateHubServerName = 0x2000,
        Option_RemoveFromListOnComplete = 0x4000,
        ALL = 0x8000
    }

    #endregion

    #region File Transfer

    public enum eLockStatus : int
    {
        [StringValue("eLockStatus.Unknown")] Unknown = 0,
        [StringValue("eLockStatus.Normal")] Normal = 1,
        [StringValue("eLockStatus.Passage")] Passage = 2,
        [StringValue("eLockStatus.EmergencyOpen")] EmergencyOpen = 3,
        [StringValue("eLockStatus.EmergencyClosed")] EmergencyClosed = 4,
    }

    #endregion

    public enum eIPEncoderProductType
    {
        Atlas = 0,
        Norravio = 1,
        eIPProductKESSET = Atlas
    }



    public enum eDeviceTypes
    {
        [StringValue("Gateway")] Gateway = 0,
        [StringValue("Router")] Router = 1,
        [StringValue("Lock")] Lock = 2,
        [StringValue("None")] None = 3,
        eDeviceTypeGateway = Gateway,
        eDeviceTypeDoor = Lock
    }


    /// <summary>
    /// Each key error group has its own NO_ERROR of 0, and its codes do not overlap those of the
    /// other groups, so a raw code fits only one group.
    /// </summary>
    public enum eKeyErrorsExpired
    {
        [StringValue("eKeyErrorsExpired.NO_ERROR")] NO_ERROR = 0,
        [StringValue("eKeyErrorsExpired.KEY_EXPIRY_WRONG_DATE")] KEY_EXPIRY_WRONG_DATE = 139,
        [StringValue("eKeyErrorsExpired.KEY_EXPIRY_WRONG_TIME")] KEY_EXPIRY_WRONG_TIME = 140,
        [StringValue("eKeyErrorsExpired.KEY_EXPIRED")] KEY_EXPIRED = 141
    }

    public enum eKeyErrorsCanceled
    {
        [StringValue("eKeyErrorsCanceled.NO_ERROR")] NO_ERROR = 0,
        [StringValue("eKeyErrorsCanceled.KEY_CANCELED_LEVEL")] KEY_CANCELED_LEVEL = 149,
        [StringValue("eKeyErrorsCanceled.KEY_CANCELED_KEY")] KEY_CANCELED_KEY = 150,
        [StringValue("eKeyErrorsCanceled.KEY_CANCELED_ID")] KEY_CANCELED_ID = 212
    }

    public enum eKeyErrorsNoAccess
    {
        [StringValue("eKeyErrorsNoAccess.NO_ERROR")] NO_ERROR = 0,
        /// <summary>
        /// The numbers are the lock's own reply codes, with the hex form given beside each, and
        /// they must stay fixed; the names jump from 14 to 17, so the names cannot be worked out
        /// from a count.
        /// </summary>
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED1")] ACCESS_DENIED1 = 105, // 0x69	Room Denies Level access on this room -This is a PMS key, it tells that the guest access has ended 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED2")] ACCESS_DENIED2 = 112, // 0x70	Lock Set to Passage Mode 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED3")] ACCESS_DENIED3 = 113, // 0x71	Lock Outed (unlocked without key) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED4")] ACCESS_DENIED4 = 118, // 0x76	Access for this level not allowed at this time (time or day zone restricted) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED5")] ACCESS_DENIED5 = 119, // 0x77	Room Denies Level access on this room -This is a to do key, it tells that the to do time period is wrong 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED6")] ACCESS_DENIED6 = 121, // 0x79	Lock Deadbolted, (lock has been deadbolted from inside) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED7")] ACCESS_DENIED7 = 130, // 0x82	Expected another Key or Mode 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED8")] ACCESS_DENIED8 = 131, // 0x83	Expected a Mode 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED9")] ACCESS_DENIED9 = 133, // 0x85	Access denied 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED10")] ACCESS_DENIED10 = 134, // 0x86	Access for this level not allowed at this time (time or day zone restricted) plus update lock 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED11")] ACCESS_DENIED11 = 135, // 0x87	Cutoff filter - OK but wait a little 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED12")] ACCESS_DENIED12 = 136, // 0x88	Access denied - time out of duress range 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED13")] ACCESS_DENIED13 = 137, // 0x89	Access denied - time out of this floor limit 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED14")] ACCESS_DENIED14 = 138, // 0x8A	Access denied, today is wrong day for this key and user cannot be sent HOME! (landlord key) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED17")] ACCESS_DENIED17 = 151, // 0x97	Room Denies Level access on this room -This is a must do key 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED18")] ACCESS_DENIED18 = 152, // 0x98	Room Denies Level access on this room -This is a not allowed key 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED19")] ACCESS_DENIED19 = 153, // 0x99	Access denied not allowed to door (floor) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED20")] ACCESS_DENIED20 = 154, // 0x9A	Not the latest key (key re-issued) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED21")] ACCESS_DENIED21 = 155, // 0x9B	Expected another key 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED22")] ACCESS_DENIED22 = 156, // 0x9C	This is valid key but in inactive state, door needs to be opened with override key 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED23")] ACCESS_DENIED23 = 157, // 0x9D	Priority key issue: access denied 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED24")] ACCESS_DENIED24 = 158, // 0x9E	Code changed (rekey) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED25")] ACCESS_DENIED25 = 161, // 0xA1	Door in lockdown mode (House Keeping key). 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED26")] ACCESS_DENIED26 = 162, // 0xA2	Access denied, holiday active 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED27")] ACCESS_DENIED27 = 165, // 0xA5	Security timeout 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED28")] ACCESS_DENIED28 = 166, // 0xA6	Access denied, this key can only be used in the expected spot by the front desk 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED29")] ACCESS_DENIED29 = 167, // 0xA7	Access denied due to Boost and Vacation 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED30")] ACCESS_DENIED30 = 168, // 0xA8	Change of guest occurred (different from  RFID_ERR_NEW_GUEST_KEY_CODE  it occurs if the code has been changed by same user) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED31")] ACCESS_DENIED31 = 169, // 0xA9	Time out of active (personal key) time range (see 5.17) 
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED32")] ACCESS_DENIED32 = 200, // 0xC8	Access denied: Non-contact Door access of a Key that has a matching Contact (i.e NC Readers - Please perform a contact card operation)
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED33")] ACCESS_DENIED33 = 201, // 0xC9	Access denied: Non contact key was used on a non-NC reader.
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED34")] ACCESS_DENIED34 = 202, // 0xCA	Access denied: Cutoff filter NC Door based access ( if key is presented before NC available time - NC door based cutoff)
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED35")] ACCESS_DENIED35 = 203, // 0xCB	Access denied: 2 minutes before or 2 minutes after the NC available time (if key modification/addition is done in non-fd mode-NC door based activated)
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED36")] ACCESS_DENIED36 = 204, // 0xCC	Access denied: Fire Alarm Active.
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED37")] ACCESS_DENIED37 = 205, // 0xCD	Access denied: ADA Active.
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED38")] ACCESS_DENIED38 = 206, // 0xCE	Access denied: PIN use is disabled.
        [StringValue("eKeyErrorsNoAccess.ACCESS_DENIED39")] ACCESS_DENIED39 = 207, // 0xCF	Access denied: Expected Custom Function Key
    }
    public enum eKeyErrorsOthers
    {
        [StringValue("eKeyErrorsOthers.NO_ERROR")] NO_ERROR = 0,
        [StringValue("eKeyErrorsOthers.WRONG_ROOM_PROPERTY_ID")] WRONG_ROOM_PROPERTY_ID = 116, // 0x74	Wrong Room Property ID
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS1")] KEYERROR_OTHERS1 = 170, // 0xAA	Commissioning key issue (property code)
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS2")] KEYERROR_OTHERS2 = 171, // 0xAB	Commissioning key issue (site code)
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS3")] KEYERROR_OTHERS3 = 172, // 0xAC	Commissioning key issue (lock ID)
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS4")] KEYERROR_OTHERS4 = 173, // 0xAD	Commissioning key needs to be encoded twice
        /// <summary>
        /// Only 174 is a member here; the codes 175 to 183 in this comment have no members of their
        /// own, so they have no display text.
        /// </summary>
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS5")] KEYERROR_OTHERS5 = 174, // 0xAE	Face card no more needed 175 0xAF	Time(date) collision on another key (key valid only for 2 min or less) 176 0xB0	Invalid key type 177 0xB1	Non-hotel key (DAT block not formatted for hotel use) 178 0xB2	Unable to read MIFARE card-damaged?  179 0xB3	Non-hotel key lacking key file block 180 0xB4	Unknown file block type 181 0xB5	Non-hotel key with words-per-block word mismatched 182 0xB6	Non-hotel file transfer aborted 183 0xB7	Non hotel key has invalid Aux Info block (simplified File Header needed [simplified per SFG]) 
        [StringValue("eKeyErrorsOthers.KEYERROR_KEY_VALID_NON_OPENINIG")] KEYERROR_KEY_VALID_NON_OPENINIG = 186, // 0xBA	key is valid non opening key doing programming
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS7")] KEYERROR_OTHERS7 = 216, // 0xD8	Encoder cannot perform this instruction
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS8")] KEYERROR_OTHERS8 = 217, // 0xD9	Encoder not valid operation-encoder busy 
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS9")] KEYERROR_OTHERS9 = 218, // 0xDA	Encoder read key failed. Could not read enough blocks in the card 
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS10")] KEYERROR_OTHERS10 = 219, // 0xDB	Read Fail-Bad Key format 
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS11")] KEYERROR_OTHERS11 = 220, // 0xDC	Failed key write, survey failed 
        [StringValue("eKeyErrorsOthers.KEYERROR_OTHERS12")] KEYERROR_OTHERS12 = 221, // 0xDD	Failed key write, System error 
    }
    public enum eKeyErrorsWrongRoom
    {
        [StringValue("eKeyErrorsWrongRoom.NO_ERROR")] NO_ERROR = 0,
        /// <summary>
        /// 123 is kept apart from the no-access codes even though it lies within their range.
        /// </summary>
        [StringValue("eKeyErrorsWrongRoom.WRONG_ROOM")] WRONG_ROOM = 123 // 0x7B/* Wrong room */,
    }

    /// <summary>
    /// The state is a ushort bit set, so a lock can report several of these at once; for example
    /// LOW_BATTERY | DEADBOLT_ENGAGED is 0x0003.
    /// </summary>
    public enum eLockState : ushort
    {
        NONE = 0x0000,
        LOW_BATTERY = 0x0001,
        DEADBOLT_ENGAGED = 0x0002,
        MECHANICAL_KEY_OVERRIDE = 0x0004,
        LOCKOUT_ENABLED = 0x0008,
        PASSAGE_ENABLED = 0x010,
        EXTERNAL_FLASH_FAIL = 0x0020,
        undefined_0040 = 0x0040,
        undefined_0080 = 0x0080,
        undefined_0100 = 0x0100,
        undefined_0200 = 0x0200,
        undefined_0400 = 0x0400,
        undefined_0800 = 0x0800,
        undefined_1000 = 0x1000,
        undefined_2000 = 0x2000,
        /// <summary>
        /// The two top bits describe whether the lock is known and reachable rather than its
        /// physical state, and they take the last places in the 16-bit word.
        /// </summary>
        LOCK_DELETED = 0x4000,
        LOCK_OFFLINE = 0x8000
    }

    public enum eMHAL_DEVICE_STATUS2
    {
        [StringValue("Open without Ingress")] MHAL_DEVSTAT_2OPEN = 0x0040,
        [StringValue("Last")] MHAL_DEVSTAT_LAST = 0x00FF
    }

    public enum eGatewayWizardOperation
    {
        None = 0,
        AddDevice = 1,
        ModifyDevice = 2,
        DeleteDevice = 3,
        DiscoveryMode = 4
    }

    public enum eGatewayWizardSource
    {
        None = 0,
        MenuToolbar = 1,
        USB_IPConnect = 2
    }

    [Serializable]
    public enum eEncoderMessageClass
    {
        /// <summary>
        /// These message class numbers come from the same numeric space as eLegacyMessageClass, so
        /// 0x0001 to 0x0005 mean different messages in each enum and the enum must be known before
        /// a value is read.
        /// </summary>
        EncoderConfiguration = 0x0001,
        EncoderIdentify = 0x0002,
        ACSPropertyCode = 0x0003,
        EncodeMIFAREExpress = 0x0004,
        ReadMIFAREExpress = 0x0005,
        ReadMIFAREResult = 0x0006,
        ReadMIFAREStandard = 0x0007,
        WriteMIFAREStandard = 0x0008,
        TransactionStatus = 0x0009,
        FirmwareUpdate = 0x000A,
        MiscellaneousControl = 0x0010,
        CancelPendingOps = 0x0011,
        CreateCommissioningKey = 0x0012,
        AsyncMesgAckSuccess = 0xFEF0,
        AsyncMesgAckError = 0xFEF1,
        AsyncMesgAckUnsupportedMesg = 0xFEF2,
        InternalDeviceStatusMesg = 0xFEF3,
        ESSDeviceConfigMesg = 0x0200,
        ESSDBSyncMesg = 0x0201,
        ESSEventMesg = 0x0202,
        /// <summary>
        /// 0xFFFF marks a class that was not recognized; the name is spelled UNDEFINDED in both
        /// message class enums, and code that uses it must keep that spelling.
        /// </summary>
        UNDEFINDED = 0xFFFF
    }

    [Serializable]
    public enum eLegacyMessageClass
    {
        GatewayConfiguration = 0x0001,
        ZigBeeNetworkControl = 0x0002,
        StatusRequest = 0x0003,
        ZigbeeMiscControl = 0x0004,
        ZigbeeFirmwareMiscControl = 0x0005,
        DeleteDevice = 0x0007,
        LockConfig = 0x0010,
        LockControl = 0x0011,
        GatewayRouterIdentification = 0x0020,
        GatewayRouterStatus = 0x0021,
        ZigbeeNetworkTopology = 0x0022,
        LockIdentification = 0x0023,
        LockEvent = 0x0024,
        LockAudit = 0x0025,
        LockUpdateProgress = 0x0026,
        MiscellaneousRequest = 0x0027,
        TransactionResponse = 0x0028,
        RFState = 0x0029,
        LockStatus = 0x0030,
        ZacRequest = 0x0031,
        TestReport = 0x0032,
        LockProgrammingAborted = 0x003D,
        VIPMessageCommand = 0x1001,
        VIPMessageEvent = 0x1002,
        /// <summary>
        /// The values from 0xC000 up describe connection, delivery and PMS traffic rather than
        /// radio messages, and 0xEEEE is used for progress updates.
        /// </summary>
        GatewayConnectionStatus = 0xC000,
        MessageDeliveryStatus = 0xC001,
        LockConnectionStatus = 0xC002,
        PMSToEplexMessage = 0xC100,
        EplexToPMSMessage = 0xC101,
        ProgressTransactionUpdate = 0xEEEE,
        /// <summary>
        /// Undefined
        /// </summary>
        UNDEFINDED = 0xFFFF,
    }

    public enum eEventTypes
    {
        [StringValue("eEventTypes.BASE_EVENT")] BASE_EVENT = 1,
        [StringValue("eEventTypes.TRANSACTION_EVENT")] TRANSACTION_EVENT = 2,
        [StringValue("eEventTypes.STATISTIC_EVENT")] STATISTIC_EVENT = 3,
        [StringValue("eEventTypes.SYSTEM_EVENT")] SYSTEM_EVENT = 4,
        [StringValue("eEventTypes.OPERATION_EVENT")] OPERATION_EVENT = 5
    }

    public enum eGlobalAttributes
    {
        //VIP Application Specific message type, using an improbable number for the messages to not accidentaly coincide
        ESGIP_MSG_VIP_SPECIAL = 0x0002,
        /// <summary>
        /// These attribute IDs sit in the high range, 0xF000 and up, so they do not clash with the
        /// small message type numbers such as 0x0002.
        /// </summary>
        ESGIP_MSG_EOS = 0xF0FF,
        ESGIP_MSG_ACK = 0xF0FE,
        ESGIP_TRANS_ID = 0xF000,
        ESGIP_CRC32 = 0xF001,
        ESGIP_DOORLIST = 0xF002,
        // Empty message
        ESGIP_MSG_NONE = 0x0000
    }

    public enum eFWARE_UPDATE_TYPE
    {
        MHAL_FW_TYPE_GATEWAY_ROUTER = 0,
        MHAL_FW_TYPE_RF_AVR = 1,
        MHAL_FW_TYPE_RF_AVR_BOOT = 2,
        MHAL_FW_TYPE_RF_EMBER = 3,
        MHAL_FW_TYPE_LOCK_FIRMWARE = 4,
        MHAL_FW_TYPE_LOCK_FIRMWARE_BOOT = 5,
        MHAL_FW_TYPE_LOCK_CONFIG_DATA = 6,

        /// <summary>
        /// The gateway router boot type is set apart at 100, clear of the lock range of 0 to 12 and
        /// of the end markers 254 and 255.
        /// </summary>
        MHAL_FW_TYPE_GATEWAY_ROUTER_BOOT = 100,

        //  BX60 xK5 Lock Firmware
        MHAL_FW_TYPE_LOCK460i_FIRMWARE = MHAL_FW_TYPE_LOCK_FIRMWARE,
        //  BX60 Lock Boot Loader
        MHAL_FW_TYPE_LOCK460i_FIRMWARE_BOOT = MHAL_FW_TYPE_LOCK_FIRMWARE_BOOT,

        // BX60 E Lock Firmware
        MHAL_FW_TYPE_LOCK660i_FIRMWARE = 7,
        /// <summary>
        /// MHAL_FW_TYPE_LOCK660i_FIRMWARE_BOOT and MHAL_FW_TYPE_7100_LOCK_FIRMWARE share the value
        /// 8, so converting 8 back to a name or text returns only one of the two members, and a
        /// switch cannot have a case for each.
        /// </summary>
        MHAL_FW_TYPE_LOCK660i_FIRMWARE_BOOT = 8,

        MHAL_FW_TYPE_7100_LOCK_FIRMWARE = 8,
        MHAL_FW_TYPE_7100_LOCK_FIRMWARE_BOOT = 9,
        MHAL_FW_TYPE_GENERIC_ENC_FIRMWARE = 10,

        //7900 Lock Firmware
        MHAL_FW_TYPE_7900_LOCK_FIRMWARE = 11,
        //7900 Lock Boot firmware
        MHAL_FW_TYPE_7900_LOCK_FIRMWARE_BOOT = 12,

        /// <summary>
        /// 254 and 255 are control values rather than images, so they mark the end of a download or
        /// clear the buffer, and a new image type must not take either.
        /// </summary>
        MHAL_FW_TYPE_DOWNLOAD_COMPLETED = 254,
        MHAL_FW_TYPE_CLEAR_HUB_BUFFER = 255
    }

    [Serializable]
    public enum eFIRMWARE_UPDATE_TYPE
    {
        MHAL_FW_TYPE_RF_AVR = 2,
        MHAL_FW_TYPE_RF_EM260 = 3,
        MHAL_FW_TYPE_HUB_MAIN = 4,
        MHAL_FW_TYPE_PACKAGE = 5,
        MHAL_FW_TYPE_AVR_BOOT = 6,
        MHAL_FW_TYPE_HUB_MFC = 0x10,
        MHAL_FW_TYPE_LOCK_MAIN = 1,
        MHAL_FW_TYPE_LOCK_BOOT = 7,
        MHAL_FW_TYPE_LOCK_RT = 8,
        MHAL_FW_TYPE_LOCK_RT_BOOT = 9,
        MHAL_FW_TYPE_LOCK_MT4 = 0x11,
        MHAL_FW_TYPE_LOCK_MT4_BOOT = 0x12,
        MHAL_FW_TYPE_LOCK_CONFIDANT = 0x13,
        MHAL_FW_TYPE_LOCK_CONFIDANT_BOOT = 0x14,
        MHAL_FW_TYPE_DOWNLOAD_COMPLETED = 0xEE,
        /// <summary>
        /// Clear hub buffer is 0x55, which falls between the hub and lock image types rather than
        /// at the top, so code that checks the numeric range of image types must exclude it.
        /// </summary>
        MHAL_FW_TYPE_CLEAR_HUB_BUFFER = 0x55,
        MHAL_FW_TYPE_LAST = 0xFF
    }

    [Serializable]
    public enum eFIRMWARE_UPDATE_LOCK_PACKAGE_TYPE
    {
        None = 0,
        MHAL_FW_LOCK_PACKAGE_TYPE_MT2RT = 1,
        MHAL_FW_LOCK_PACKAGE_TYPE_MT2MT4 = 2,
        MHAL_FW_LOCK_PACKAGE_TYPE_MT2Confidant = 3,
        MHAL_FW_LOCK_PACKAGE_TYPE_LAST = 0xFF
    }

    [Serializable]
    public enum eFloorLockdownCommandType
    {
        None = 0,
        SetFloorLockDown,
        BackToNormalState,
        GetFlorLockdownStatus,
    }

    [Serializable]
    public enum eElevatorRelayStatus
    {
        /// <summary>
        /// None is -1 so that 0 can stand for Success, and the failure codes go up from 1.
        /// </summary>
        None = -1,
        Success = 0,
        RoomNotFound,
        FloorNotFound,
        RelayDataNotFound,
        InvalidRelayGroup,
        InvalidRelayID,
        DatabaseError
    }

    #region HUB Diagnostics

    /// <summary>
    /// No value is given for any member, so they count up from 0 with CancelTest as 0, and putting
    /// a new command in the middle changes the number of every command after it.
    /// </summary>
    public enum eDiagnosticCommand
    {
        CancelTest,
        StartLoopBackTest,
        StartLineIdleTest,
        RetrieveTraceLog,
        TestStatus
    }

    #endregion
    #region Lock Event Types

    /// <summary>
    /// These are single bits that a lock event can combine; MHAL_1_LAST uses every bit of the 16,
    /// so it cannot be tested as one flag with a bitwise AND.
    /// </summary>
    public enum eLockEventTypes
    {
        [StringValue("Date Time Error")] MHAL_1_DATEERR = 0x0001,
        [StringValue("Unlock")] MHAL_1_UNLOCK = 0x0002,
        [StringValue("Forced")] MHAL_1_FORCED = 0x0004,
        [StringValue("Open")] MHAL_1_OPEN = 0x0008,
        [StringValue("latched")] MHAL_1_LATCHED = 0x0010,
        [StringValue("Deadbolt")] MHAL_1_DEADBOLT = 0x0020,
        [StringValue("Ajar")] MHAL_1_AJAR = 0x0040,
        [StringValue("Low Battery")] MHAL_1_LOBAT = 0x0080,
        [StringValue("Open door")] MHAL_1_OPEN_DOOR = 0x0100,
        [StringValue("Override sequence")] MHAL_1_OVERRIDE_SEQ = 0x0200,
        [StringValue("Remote command")] MHAL_1_REMOTE = 0x0400,
        [StringValue("E-Gress")] MHAL_1_EGRESS = 0x0800,
        [StringValue("Last")] MHAL_1_LAST = 0xFFFF
    }
    #endregion
    #region Gateway Setting
    public enum eGatewayStatus
    {
        /// <summary>
        /// Offline is 0 here, but in eHUBSTATUS 0 means online, so a hub status cannot be cast
        /// straight to a gateway status.
        /// </summary>
        [StringValue("Gateway Offline")] OFFLINE = 0,
        [StringValue("Gateway Online")] ONLINE = 1,
        [StringValue("Gateway Commissioning Pending")] COMMISSIONING_PENDING = 2,
        [StringValue("Gateway Status Unknown")] UNKNOWN = 3,
        [StringValue("Gateway Not Registered")] NOT_REGISTERED = 4,
        [StringValue("Gateway IP Address Different")] IP_DIFFERENT = 5
    }
    #endregion

    #endregion

}
