using Symelor.Framework.Toolbox;
using System;
using System.Runtime.InteropServices;

// This file is based on MHAL_HL_IP.h in the "cm468_HL_IP" project
namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region Enumerators

    /// <summary>
    /// TestNotRunning is 0, the default of an uninitialised field; values follow declaration order.
    /// </summary>
    public enum eConnectivityTestingTestStatus
    {
        TestNotRunning,
        LoopBackTestInProgress,
        LineIdleTestInProgress
    }

    /// <summary>
    /// Only zero and negative values are used, so these categories never collide with positive
    /// numbers.
    /// </summary>
    public enum eAttributeDataCategories
    {
        ZCL_NO_DATA_ATTRIBUTE = 0x00,
        ZCL_CHAR_or_OCTET_STRING_ATTRIBUTE = -1,
        EPLEX_CUSTOM_BLOB_ATTRIBUTE = -2,
        ZCL_LONG_CHAR_or_LONG_OCTET_STRING_or_STRUCTURE_ATTRIBUTE = -3,
        TYPE_NOT_HANDLED = -4
    }

    /// <summary>
    /// Values are the wire type codes, and a field of this type must carry them unchanged, so none
    /// may be renumbered.
    /// </summary>
    public enum eAttributeTypes
    {
        ZCL_NO_DATA_ATTRIBUTE_TYPE = 0x00,
        ZCL_DATA8_ATTRIBUTE_TYPE = 0x08,
        ZCL_DATA16_ATTRIBUTE_TYPE = 0x09,
        ZCL_DATA24_ATTRIBUTE_TYPE = 0x0a,
        ZCL_DATA32_ATTRIBUTE_TYPE = 0x0b,
        ZCL_BOOLEAN_ATTRIBUTE_TYPE = 0x10,
        ZCL_BITMAP8_ATTRIBUTE_TYPE = 0x18,
        ZCL_BITMAP16_ATTRIBUTE_TYPE = 0x19,
        ZCL_BITMAP24_ATTRIBUTE_TYPE = 0x1a,
        ZCL_BITMAP32_ATTRIBUTE_TYPE = 0x1b,
        ZCL_INT8U_ATTRIBUTE_TYPE = 0x20,
        ZCL_INT16U_ATTRIBUTE_TYPE = 0x21,
        ZCL_INT24U_ATTRIBUTE_TYPE = 0x22,
        ZCL_INT32U_ATTRIBUTE_TYPE = 0x23,
        ZCL_INT8S_ATTRIBUTE_TYPE = 0x28,
        ZCL_INT16S_ATTRIBUTE_TYPE = 0x29,
        ZCL_INT24S_ATTRIBUTE_TYPE = 0x2a,
        ZCL_INT32S_ATTRIBUTE_TYPE = 0x2b,
        ZCL_ENUM8_ATTRIBUTE_TYPE = 0x30,
        ZCL_ENUM16_ATTRIBUTE_TYPE = 0x31,
        ZCL_FLOAT_SEMI_ATTRIBUTE_TYPE = 0x38,
        ZCL_FLOAT_SINGLE_ATTRIBUTE_TYPE = 0x39,
        ZCL_FLOAT_DOUBLE_ATTRIBUTE_TYPE = 0x3a,
        ZCL_OCTET_STRING_ATTRIBUTE_TYPE = 0x41,
        ZCL_CHAR_STRING_ATTRIBUTE_TYPE = 0x42,
        ZCL_LONG_OCTET_STRING_ATTRIBUTE_TYPE = 0x43,
        ZCL_LONG_CHAR_STRING_ATTRIBUTE_TYPE = 0x44,
        ZCL_STRUCTURE_ATTRIBUTE_TYPE = 0x4c,
        ZCL_TIME_OF_DAY_ATTRIBUTE_TYPE = 0xe0,
        ZCL_DATE_ATTRIBUTE_TYPE = 0xe1,
        ZCL_CLUSTER_ID_ATTRIBUTE_TYPE = 0xe8,
        ZCL_ATTRIBUTE_ID_ATTRIBUTE_TYPE = 0xe9,
        ZCL_BACNET_OID_ATTRIBUTE_TYPE = 0xea,
        ZCL_IEEE_ADDRESS_ATTRIBUTE_TYPE = 0xf0,
        EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE = 0xfe,
        ZCL_UNKNOWN_ATTRIBUTE_TYPE = 0xff,
        // The attribute ID (not a type) that carries the transaction ID.
        ATTRIBUTE_TRANSACTION_ID = 0xF000
    }

    /// <summary>
    /// Values follow declaration order starting at 0, with DHSP_VALID as 0; new codes belong at the
    /// end so existing numbers stay the same.
    /// </summary>
    public enum eCM_DHSP_ErrorCodes
    {
        [StringValue("VALID")]
        DHSP_VALID,
        [StringValue("Message too small")]
        DHSP_MESSAGE_TOO_SMALL,
        [StringValue("Invalid Message Type")]
        INVALID_MESSAGE_TYPE,
        [StringValue("Invalid Message Type and size")]
        INVALID_MESSAGE_TYPE_SIZE,
        [StringValue("Invalid Message Marshaling")]
        INVALID_MESSAGE_MARSHALING,
        NoError = DHSP_VALID
    }

    /// <summary>
    /// The explicit byte values match the status codes sent by the device, so they must not be
    /// renumbered.
    /// </summary>
    [Serializable]
    public enum eBatteryStatus
    {
        [StringValue("eBatteryStatus_Normal")]
        Normal = 0x00,
        [StringValue("eBatteryStatus_Low")]
        Low = 0x01,
        [StringValue("eBatteryStatus_Dead")]
        Dead = 0x02
    }

    /// <summary>
    /// Bit values meant to be combined in the one-byte MHAL_flags field; 0x02 means the same as
    /// IgnoreRecommission in eCommissionningFlags.
    /// </summary>
    public enum eCommissioningFlag
    {
        [StringValue("IP is static")]
        MHAL_FLAGS_IPISSTATIC = 0x01,
        [StringValue("Ignore further commissioning msg")]
        MHAL_IGNORE_RECOMMISSION = 0x02, // ignore further commissioning messages v1.60
    }

    /// <summary>
    /// Each value is a single bit, so several can be set at once, e.g. DisableCLI | EncryptTCP =
    /// 0x05, and all six fit in one byte (highest 0x20).
    /// </summary>
    public enum eCommissionningFlags
    {
        [StringValue("eCommissionningFlags.DisableCLI")]
        DisableCLI = 0x01,
        [StringValue("eCommissionningFlags.IgnoreRecommission")]
        IgnoreRecommission = 0x02,
        [StringValue("eCommissionningFlags.EncryptTCP")]
        EncryptTCP = 0x04,
        [StringValue("eCommissionningFlags.RebootImmediately")]
        RebootImmediately = 0x08,
        [StringValue("eCommissionningFlags.ZBUseForm")]
        ZBUseForm = 0x10,
        [StringValue("eCommissionningFlags.ZBScanFormExtID")]
        ZBScanFormExtID = 0x20
    }

    public enum eCommunicationProtocol
    {
        [StringValue("eCommunicationProtocol.None")]
        None = 0x00,
        [StringValue("eCommunicationProtocol.IP")]
        IP = 0x01,
        [StringValue("eCommunicationProtocol.USB")]
        USB = 0x02
    }

    /// <summary>
    /// Single-bit masks tested against an event bitfield; the trailing comments show each bit in
    /// binary.
    /// </summary>
    public enum eDATE_TIME_EVENT_MASKOLD
    {
        [StringValue("Ajar")]
        MHAL_MASK_EVENT_AJAR = 0x8, // 1000
        [StringValue("Lock")]
        MHAL_MASK_EVENT_LOCK = 0x4, // 0100
        [StringValue("Egress")]
        MHAL_MASK_EVENT_EGRESS = 0x2, // 0010
    }

    /// <summary>
    /// 0x00 selects all device types rather than one of them; hub values sit at the top of the byte
    /// range (0xfd, 0xfe).
    /// </summary>
    public enum eDEVICE_TYPES
    {
        [StringValue("Locks")]
        MHAL_DEVICE_LOCKS = 0x01,
        [StringValue("All devices")]
        MHAL_DEVICE_ALL_DEVICE_TYPES = 0x00,
        [StringValue("Hub")]
        MHAL_DEVICE_HUB = 0xfe,
        [StringValue("MFC")]
        MHAL_DEVICE_HUB_MFC = 0xfd,
    }

    /// <summary>
    /// Explicit values from 0x01, so 0 does not match any action and marks an unset value.
    /// </summary>
    public enum eActionType
    {
        MessageToCoordinator = 0x01,
        MessageToLock = 0x02,
        MessageToRouter = 0x03,
        MessageFromCoordinator = 0x04,
        MessageFromLock = 0x05,
        MessageFromRouter = 0x06,
        MessageToAllLocks = 0x07,
    }

    /// <summary>
    /// No explicit values, so each name's number is its position; inserting or reordering names
    /// changes the number of every later name, including any values already stored.
    /// </summary>
    public enum NotificationTemplates
    {
        PartialCode,
        PartialCode1,
        PartialCode2,
        PartialCode3,
        PartialCode4,
        LevelName,
        UserLevelName,
        LevelID,
        PeriodStart,
        PeriodStart1,
        PeriodStart2,
        PeriodStart3,
        PeriodStart4,
        PeriodEnd,
        PeriodEnd1,
        PeriodEnd2,
        PeriodEnd3,
        PeriodEnd4,
        DoorName,
        CodeCount,
        CodeCount1,
        CodeCount2,
        CodeCount3,
        CodeCount4,
        PinPrefix,
        TotalDoors,
        Succeded,
        Failed,
        TimedOut,
        NotInService,
        Offline,
        CancelCodeStatus,
        MessageTimeStamp,
        NetworkName,
        WebUser,
        SourceTZ,
        DestTZ,
        DateTime,
        AuditCount,
        AuditPeriod,
        LockAuditID,
        Status,
        FailedReason,
        EventCount,
        CustomNotificationDesc,
        MACAddress,
        IPAddress,
        DeviceID,
        GateWayName
    }
    #endregion

    #region Structures

    /// <summary>
    /// Size depends on the marshalled element size of data: 32 entries plus the 2-byte count and
    /// the 4-byte uptime, with Pack = 1 so nothing is inserted between them.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_HUBSTATS_STATUS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32, ArraySubType = UnmanagedType.Struct)]
        public MHAL_LOCK_STATS[] data;
        public UInt16 numDevices;
        public UInt32 uptimeSeconds;
    }

    /// <summary>
    /// Sequential with Pack = 1, so the fields lie back to back and the layout is 114 bytes: eight
    /// UInt32 (32), panID (2), txPower and radioChannel (2), the 60-byte array, hubID and
    /// propertyNumber (4), eventMask (4), two flag bytes (2), then two UInt32 (8). Reordering,
    /// resizing or inserting a field shifts every later byte the hub reads.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_HUB_COMMISSION  // FROM MHAL.h
    {
        public UInt32 hostIP;       // for build 3.10 hubs - can based on users choice be the actual IP of the host, otherwise 255.255.255.255
        public UInt32 hostPort; // New for V2 Hubs.  required for UDP only
        public UInt32 hubIP;        // changed from FO_HALC_IP_ADDR                 leave as 0.0.0.0 IP address will be found from MAC
        public UInt32 hubPort;      // changed from FO_HALC_TCP_PORT                leave as 0
        public UInt32 GatewayIP;     //                                               new for v1.70 rather than assuming the .1 router
        public UInt32 netMask;      //                                                new for v1.70 D0300808
        public UInt32 dnsIP;        //                                                not used yet but added for completeness
        public UInt32 ZigBee_Ch_Mask;
        public UInt16 panID;        // changed from FO_HALC_RADIO_PAN_ID
        /// <summary>
        /// Signed so negative transmit power settings fit; the byte range is -128 to 127.
        /// </summary>
        public sbyte txPower;    //                                                 changed to sbyte to support both 24/212 same range -10,-4,+2   +2 is max for ST Micro +3 is max for Atmel (better still 08-49-00-00)
        public byte radioChannel;    // changed from FO_HALC_RADIO_CHANNEL
        /// <summary>
        /// SizeConst fixes the buffer at 60 bytes; the array assigned here must hold exactly 60
        /// elements for marshalling to keep the 114-byte layout.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 60)]
        public Byte[] extPANID_MessengerServerName_SecurityKey;     // leave for forward compatibility
        public UInt16 hubID;         // changed from isp_hub_number
        public UInt16 propertyNumber;      // changed from isp_property_number
        public UInt32 eventMask;            // dynamic hub event masking when property is removed.
        public byte deviceStatusUpdate;
        /// <summary>
        /// Holds the bits of eCommissionningFlags, combined with OR into one byte, so only the low
        /// 8 bits of the enum values can be carried.
        /// </summary>
        public byte MHAL_flags;            //                                                 used for static IP as well as CLI disable and the ignore recommission flag new for v1.70 D0300808
        public UInt32 externalDeviceID;    //                                               this is the ID that is sent to the server as the DeviceID (not the CPU ID), added v1.91
        public UInt32 registeredHubIP;     //                                               the IP of the Symelor server
    } // MHAL_HUB_COMMISSION

    /// <summary>
    /// Explicit offsets total 28 bytes: six MAC bytes, four UInt32 from offset 6 to 25, then two
    /// pad bytes at 26 and 27 that round the size to a multiple of 4.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_HUB_COMMISSIONING_REQUEST
    {
        [FieldOffset(0)] public byte hubMAC1;      //FO_HALC_MAC1;
        [FieldOffset(1)] public byte hubMAC2;      //FO_HALC_MAC2;
        [FieldOffset(2)] public byte hubMAC3;      //FO_HALC_MAC3;
        [FieldOffset(3)] public byte hubMAC4;      //FO_HALC_MAC4;
        [FieldOffset(4)] public byte hubMAC5;      //FO_HALC_MAC5;
        [FieldOffset(5)] public byte hubMAC6;      //FO_HALC_MAC6;

        [FieldOffset(6)] public UInt32 hubIP;      //FO_HALC_IP_ADDR;
        [FieldOffset(10)] public UInt32 hubPort;   //FO_HALC_TCP_PORT;

        [FieldOffset(14)] public UInt32 DeviceID;  //keep it as of MHAL.h, but may have to change the name later since it now includes CPU ID as well as EXTERNAL ID
        [FieldOffset(18)] public UInt32 ExternalID;       //build 9.08 new for the MFC

        [FieldOffset(22)] public UInt32 targetHubIP;   //should be the same as the HostIP in the commissioning structure

        [FieldOffset(26)] private byte pad1;
        [FieldOffset(27)] private byte pad2;
    } // MHAL_HUB_COMMISSIONING_REQUEST

    /// <summary>
    /// Explicit layout of 22 bytes: UInt32 at 0, MAC bytes 4 to 9, two UInt32 at 10 and 14, ushort
    /// at 18, flag at 20 and pad at 21.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_HUB_START
    {
        [FieldOffset(0)] public UInt32 externalID;  // build 9.08, replaces deviceID and cpuID - the commissioned ID of the hub that the MFC is working on currently

        [FieldOffset(4)] public byte hubMAC1;       //FO_HALC_MAC1;
        [FieldOffset(5)] public byte hubMAC2;       //FO_HALC_MAC2;
        [FieldOffset(6)] public byte hubMAC3;       //FO_HALC_MAC3;
        [FieldOffset(7)] public byte hubMAC4;       //FO_HALC_MAC4;
        [FieldOffset(8)] public byte hubMAC5;       //FO_HALC_MAC5;
        [FieldOffset(9)] public byte hubMAC6;       //FO_HALC_MAC6;

        [FieldOffset(10)] public UInt32 hubIP;      //FO_HALC_IP_ADDR;
        [FieldOffset(14)] public UInt32 hubPort;    //FO_HALC_TCP_PORT;

        [FieldOffset(18)] public ushort hubPropertyID;
        [FieldOffset(20)] public byte MHAL_flags;   //this is only used to pass the DisableCLI to the hub. Normally adhoc_link will automatically disable the DisableCLI flag, so we need to pass that info - build 9.02
        /// <summary>
        /// Keeps the structure at 22 bytes; removing it shrinks the marshalled size to 21.
        /// </summary>
        [FieldOffset(21)] public byte pad;          //build 9.23 pad out to 22 char because we know there is a tail 0xff after this structure
    } // MHAL_HUB_START

    /// <summary>
    /// 16 bytes: UInt32 at 0, four UInt16 at 4 to 11, dumpType at 12 and three pad bytes so the
    /// total is a multiple of 4.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    public struct MHAL_INTERROGATION
    {
        [FieldOffset(0)] public UInt32 dumpLen;                    // length of dump requested
        [FieldOffset(4)] public UInt16 pointer;                    // starting index in Flash to return dump
        [FieldOffset(6)] public UInt16 XPKcomb1;                   // these 3 are for FW version checking at the lock
        [FieldOffset(8)] public UInt16 XPKcomb2;
        [FieldOffset(10)] public UInt16 XPKcomb3;
        [FieldOffset(12)] public byte dumpType;                    // 1=flash dump1,2=flash dump2,3=flash dump3,4=flash dump4,8=hls log,9=QP log
        [FieldOffset(13)] public byte pad1;
        [FieldOffset(14)] public byte pad2;
        [FieldOffset(15)] public byte pad3;
    } // MHAL_INTERROGATION

    /// <summary>
    /// 28 bytes: 24 single-byte key slots at offsets 0 to 23, then keyLen as a UInt32 at 24. keyLen
    /// can state a length larger than the 24 slots, so a reader must bound it before indexing.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_KEYDATA        // to be cast double
    {
        [FieldOffset(0)] public byte keyData1;                            // hls key storage
        [FieldOffset(1)] public byte keyData2;
        [FieldOffset(2)] public byte keyData3;
        [FieldOffset(3)] public byte keyData4;
        [FieldOffset(4)] public byte keyData5;
        [FieldOffset(5)] public byte keyData6;
        [FieldOffset(6)] public byte keyData7;
        [FieldOffset(7)] public byte keyData8;
        [FieldOffset(8)] public byte keyData9;
        [FieldOffset(9)] public byte keyData10;
        [FieldOffset(10)] public byte keyData11;
        [FieldOffset(11)] public byte keyData12;
        [FieldOffset(12)] public byte keyData13;
        [FieldOffset(13)] public byte keyData14;
        [FieldOffset(14)] public byte keyData15;
        [FieldOffset(15)] public byte keyData16;
        [FieldOffset(16)] public byte keyData17;
        [FieldOffset(17)] public byte keyData18;
        [FieldOffset(18)] public byte keyData19;
        [FieldOffset(19)] public byte keyData20;
        [FieldOffset(20)] public byte keyData21;
        [FieldOffset(21)] public byte keyData22;
        [FieldOffset(22)] public byte keyData23;
        [FieldOffset(23)] public byte keyData24;
        [FieldOffset(24)] public UInt32 keyLen;
    } // MHAL_KEYDATA

    /// <summary>
    /// 24 bytes: three UInt32 (0 to 11), three UInt16 (12 to 17), five bytes (18 to 22) and a pad
    /// byte at 23.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_KEYUSED
    {
        [FieldOffset(0)] public UInt32 MHAL_lockEvent1;         // decimal time of last lock or ajar event. if an ajar then the time will be 900 secs after the last key was used
        [FieldOffset(4)] public UInt32 newkeyTime;              // unused at hub level, but essential for server, so included here
        [FieldOffset(8)] public UInt32 usedTime;                // record the time the key was successfully used
        [FieldOffset(12)] public UInt16 propertyID;             // the property
        [FieldOffset(14)] public UInt16 keyIndex;               // this is the index not the sequence
        [FieldOffset(16)] public UInt16 keySeq;                 // the key sequence number
        [FieldOffset(18)] public byte keyLevel;                 // the key level
        [FieldOffset(19)] public byte keyID;                    // key isset if the key is set - required for new lock builds. this should be valid 1-255
        [FieldOffset(20)] public byte keyType;                  // defines what type of event it is E/L/etc
        [FieldOffset(21)] public byte keyErr;                   // for when the key password is rejected for unknown reasons see keyErrCodes 0=success 2=code too long 3=code duplicated 4=invalid PIN 5=invalid hotel code 6=error adding key 7=PMS timeout 8=mobile phone message timeout
        [FieldOffset(22)] public byte MsgSeq;                   // internal count for the locks message sequence
        /// <summary>
        /// Pads the structure to 24 bytes so it stays a multiple of 4.
        /// </summary>
        [FieldOffset(23)] byte pad2;
    } // MHAL_KEYUSED

    /// <summary>
    /// 12 bytes with Pack = 1: UInt32, three UInt16, two signed bytes.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_LOCK_STATS
    {
        public UInt32 RegDateTime;
        public UInt16 deviceID;     // used to store the device number here (hub position 0-9
        public UInt16 OfflineCT;
        public UInt16 PollMissCT;
        /// <summary>
        /// Signed because signal strength readings are negative values.
        /// </summary>
        public SByte RSSIHubValue;
        public SByte LockValue;
    }

    /// <summary>
    /// 12 bytes with Pack = 1: deviceID (2), deviceType (1) and nine version bytes.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_LOCK_VERSION
    {
        public UInt16 deviceID;
        public byte deviceType;
        public byte lockFWVerYY;       // called lockFWVer in 03Hub    0   These 4 bytes can be printed using 02x as separate bytes to make YY.MM.DD.REV which is easier to read
        public byte lockFWVerMM;       //                              0
        public byte lockFWVerDD;       //                              0
        public byte lockFWVerREV;      //                              0
        public byte lockRFFWVerX;      //                              0   These 2 bytes are to be printed as XX.YY using 02x on separate bytes
        public byte lockRFFWVerY;      //                              0
        public byte zbFWVerX;          //                              0   these 3 bytes are used for zigbee firmware version to be printed using 02x separated by . as 02x.02x.02x
        public byte zbFWVerY;          //                              0
        public byte zbFWVerZ;          //                              0
    };

    /// <summary>
    /// 44 bytes with Pack = 1: receivedAt (4), deviceID and WakeUpInterval (4), deviceType (1), 14
    /// product string bytes, then 22 version and type bytes and two signed RSSI bytes. Each version
    /// part is one byte, so it holds 0 to 255 and prints as two hex digits with 02x.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Sequential, Pack = 1, CharSet = CharSet.Ansi)]
    internal struct MHAL_LOCK_XVERSION
    {
        public UInt32 receivedAt;
        public UInt16 deviceID;
        public UInt16 WakeUpInterval;
        public byte deviceType;
        public byte productStr1;       //125    '}'     major version char
        public byte productStr2;       //109    'm'     minor version char
        public byte productStr3;       //48     '0'     minor version digit
        public byte productStr4;       //45     '-'
        public byte productStr5;       //104    'h'     hardware char
        public byte productStr6;       //45     '-'
        public byte productStr7;       //65     'A'     variant char 1
        public byte productStr8;       //77     'M'     variant char 2
        public byte productStr9;       //66     'B'     variant char 3
        public byte productStr10;      //45     '-'
        public byte productStr11;      //52     '4'     app lines
        public byte productStr12;      //54     '6'
        public byte productStr13;      //56     '8'
        public byte productStr14;      //125    '}'     null byte
        public byte lockFWVerYY;       // called lockFWVer in 03Hub    derived from Words 18bit 0     These 4 bytes can be printed using 02x as separate bytes to make YY.MM.DD.REV which is easier to read
        public byte lockFWVerMM;       //                              derived from Words 18bit 0
        public byte lockFWVerDD;       //                              derived from Words 18bit 0
        public byte lockFWVerREV;      //                              derived from Words 18bit 0
        public byte bootFWVerYY;       //                              bootLoaderFirstVer 68 bits 6-13 (45-52)
        public byte bootFWVerMM;       //                              bootLoaderFirstVer 68 bits 2-5  (41-44) & 14-17 (53-56)
        public byte bootFWVerDD;       //                              bootLoaderFirstVer 68 bits 32-35 (71-74)
        public byte bootFWVerREV;      //                              bootLoaderFirstVer 68 bits 24-31 (63-70)
        public byte lockRFFWVerX;      // stored in bits 132-135       calculated in 03Hub  0   These 2 bytes are to be printed as XX.YY using 02x on separate bytes
        public byte lockRFFWVerY;      // stored in bits 136-139       calculated in 03Hub  0
        public byte BootRFFWVerX;      // stored in bits 140-143       calculated in 03Hub  0
        public byte BootRFFWVerY;      // stored in bits 144-147       calculated in 03Hub  0
        public byte EmberFWVerX;       // stored in bits 192-195       calculated in 03Hub  0   these 3 bytes are used for zigbee ember firmware version to be printed using 02x separated by . as 02x.02x
        public byte EmberFWVerY;       //                              calculated in 03Hub  0
        public byte QuantumFWVerYY;    // stored in bits 196-207       calculated in 03Hub  0
        public byte QuantumFWVerMM;    //                              calculated in 03Hub  0
        public byte QuantumFWVerDD;    //                              calculated in 03Hub  0
        public byte QuantumFWVerREV;   // stored in bits 208-211       calculated in 03Hub  0
        public byte ZigBeeDeviceType;  //added for 03-DD            calculated in 03Hub  0
        public SByte hub2lockRSSI;   //added for 03-DD
        public SByte lock2hubRSSI;   //added for 03-DD
    };

    /// <summary>
    /// 16 bytes: four fields at 4-byte steps, so each of the three enum types must marshal to at
    /// most 4 bytes or they overlap.
    /// </summary>
    [Serializable, StructLayout(LayoutKind.Explicit, Pack = 1, CharSet = CharSet.Ansi)]
    public struct MHAL_RESP     // SYMELOR_HL reply to client app
    {
        [FieldOffset(0)] public e_ack ack;                     // E_ACK state
        [FieldOffset(4)] public e_flowCtl flowCtl;             // E_FLOWCTL
        [FieldOffset(8)] public eMHAL_HANDSHAKE errorCode;     // error code if Nack received
        [FieldOffset(12)] public UInt32 transactionID;
    }// MHAL_RESP

    #endregion
}
