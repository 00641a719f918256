/*
 * Fixed-layout structs whose marshaled byte layout is set by StructLayout and MarshalAs
 * attributes, describing messages that carry hub and device identifiers. A message nests as an
 * envelope, then a 28-byte MHAL_HEADER, then a payload. The envelope holds a message type and a
 * 32-bit signature. The payload is either one overlapping view of MHAL_DHSP_MSG_UNION or a bulk
 * block such as device status, audits or firmware status. The *_SER_* structs fix the payload to
 * one concrete type and add trailing pad arrays, so each message kind gets its own fixed marshaled
 * size. With Pack = 1 no alignment gaps are inserted, so offsets follow directly from field
 * widths, and resizing or reordering a field shifts every later byte.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region Lock Messages
  /// <summary>
  /// Offsets with Pack = 1: the five 4-byte fields fill 0–19, hubID sits at 20, deviceID at 22,
  /// then four single bytes at 24–27, 28 bytes in all; the message body structs below embed it as
  /// their first field.
  /// </summary>
  [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_HEADER
    {
        [MarshalAs(UnmanagedType.U4)]
        public UInt32 MHAL_hubClass;

        [MarshalAs(UnmanagedType.U4)]
        public UInt32 msgTimestamp;

        [MarshalAs(UnmanagedType.U4)]
        public UInt32 expiryTime;

        [MarshalAs(UnmanagedType.U4)]
        public UInt32 transactionID;

        [MarshalAs(UnmanagedType.I4)]
        public UInt32 ExternalDeviceID;

        [MarshalAs(UnmanagedType.U2)]
        public UInt16 hubID;

        [MarshalAs(UnmanagedType.U2)]
        public UInt16 deviceID;

        [MarshalAs(UnmanagedType.U1)]
        public Byte deviceType;

        [MarshalAs(UnmanagedType.U1)]
        public Byte msgTag;

        [MarshalAs(UnmanagedType.U1)]
        public Byte priority;

        /// <summary>
        /// Last header byte; removing it would move every payload field that follows the header
        /// back by one.
        /// </summary>
        [MarshalAs(UnmanagedType.U1)]
        public Byte unused1;

    }

    
    /// <summary>
    /// Generic envelope: message type, signature, then MHAL_msg, which holds a regular message and
    /// a bulk message one after the other.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP
    {
        public eMHAL_MSG_TYPE MHAL_msgType;
        public UInt32 MHAL_signature;
        public MHAL_DHSP_MSGTYPE_UNION MHAL_msg;

    }

    
    /// <summary>
    /// Same envelope as MHAL_DHSP but with only the regular MHAL_DHSP_MSG, so its marshaled size
    /// leaves out the bulk part.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER
    {
        public eMHAL_MSG_TYPE MHAL_msgType;
        public UInt32 MHAL_signature;
        public MHAL_DHSP_MSG msg;
    }

    
    /// <summary>
    /// Every member starts at offset 0, so all of them share the same bytes and the struct is as
    /// large as its largest member; writing one member overwrites the bytes of the others, and only
    /// the member matching the message at hand is meaningful.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal struct MHAL_DHSP_MSG_UNION
    {
        [FieldOffset(0)]
        public MHAL_HUB_START     hubStart;
        [FieldOffset(0)]
        public MHAL_DEVICE_ASSIGN deviceAssign;
        [FieldOffset(0)]
        public MHAL_KEYDATA keyData;
        [FieldOffset(0)]
        public eMHAL_HUB_ERROR_CODE hubError;
        [FieldOffset(0)]
        public MHAL_KEYUSED keyUsed;
        [FieldOffset(0)]
        public MHAL_DATE_TIME_EVENT   dateTime;
        [FieldOffset(0)]
        public UInt32 eventMask;
        /// <summary>
        /// eventMask and eventMaskFromLock are two names for the same four bytes.
        /// </summary>
        [FieldOffset(0)]
        public UInt32 eventMaskFromLock;
        [FieldOffset(0)]
        public MHAL_HUB_COMMISSIONING_REQUEST hubCommissioningRequest;
        [FieldOffset(0)]
        public MHAL_INTERROGATION             interrogateRequest;
        /// <summary>
        /// fwupdate is 24 bytes, so the union is at least that large.
        /// </summary>
        [FieldOffset(0)]
        public MHAL_FWUPDATE                  fwupdate;
        [FieldOffset(0)]
        public MHAL_GET_HUB_INFO              getHubInfo;
        [FieldOffset(0)]
        public MHAL_LOCK_STATS                LockStats;
        /// <summary>
        /// FWType overlaps byte 0, the same byte as fwupdate.FWType, because FWType is also the
        /// first field of MHAL_FWUPDATE.
        /// </summary>
        [FieldOffset(0)]
        public Byte FWType;
    }

    
    /// <summary>
    /// Regular message body: the 28-byte header followed directly by the overlapping payload union.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_MSG
    {
        public MHAL_HEADER MHAL_hdr;
        public MHAL_DHSP_MSG_UNION MHAL_msg ;
    }
    
    /// <summary>
    /// Sequential layout, so bulk is placed right after the end of msg and the struct's size is the
    /// sum of both parts.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_MSGTYPE_UNION
    {
        public MHAL_DHSP_MSG msg;
        public MHAL_DHSP_BULK bulk;
    }


    #region Bulk



    /// <summary>
    /// Bulk body with a union payload; the per-kind BULK structs below hold the same header with
    /// one concrete payload and padding instead.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal  struct MHAL_DHSP_BULK
    {
        public MHAL_HEADER MHAL_hdr;
        public MHAL_DHSP_BULK_MSG_UNION MHAL_msg ;
    }

    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal  struct MHAL_DHSP_BULK_MSG_UNION
    {
        /// <summary>
        /// Every bulk payload is placed at offset 8 of the union, so bytes 0–7 belong to no field;
        /// in MHAL_DHSP_BULK the payload therefore starts 36 bytes into the body (28 header + 8).
        /// </summary>
        [FieldOffset(8)]
        public  MHAL_DEVICE_STATUS      devStatus;
        [FieldOffset(8)]
        public  MHAL_AUDITDATA          auditData;
        [FieldOffset(8)]
        public  MHAL_HUB_COMMISSION     commData;
        [FieldOffset(8)]
        public  MHAL_FIRMWARE_STATUS    firmwareStatus;
        [FieldOffset(8)]
        public  MHAL_FIRMWARE_XSTATUS   firmwareXStatus;
        [FieldOffset(8)]
        public  METADATA_ATTRIBUTS      metaData;
        [FieldOffset(8)]
        public  MHAL_HUBSTATS_STATUS    hubSTATSStatus;


    }

    //This is define for sending both device status as well as audits
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_DEVICES
    {
        /// <summary>
        /// The device status takes 428 bytes (12 bytes of hub fields plus 32 entries of 13 bytes);
        /// with the header and the 112-byte pad the body comes to 28 + 428 + 112 = 568 bytes.
        /// </summary>
        public MHAL_HEADER            MHAL_hdr;
        public MHAL_DEVICE_STATUS     devStatus;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 112, ArraySubType = UnmanagedType.U1)]
        public Byte[] pad;
    }

    //This is define for sending both device status as well as audits
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_AUDITS
    {
        /// <summary>
        /// No padding: the 28-byte header plus the 476-byte audit block gives a 504-byte body.
        /// </summary>
        public MHAL_HEADER          MHAL_hdr;
        public MHAL_AUDITDATA        auditData;
    }

    //This is define for sending hub commission pass
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_HUB_COMMISSION
    {
        public MHAL_HEADER          MHAL_hdr;
        public MHAL_HUB_COMMISSION  hubCommission;
        /// <summary>
        /// The 425 pad bytes follow the commissioning data, so changing either one changes the
        /// total length of this body.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 425, ArraySubType = UnmanagedType.U1)]
        public Byte[] pad;
    }

   
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct METADATA_ATTRIBUTS
    {
        public Byte[] data;
    }

    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_METADATA_ATTRIBUTS
    {
        /// <summary>
        /// Body with the header only and no payload field.
        /// </summary>
        public MHAL_HEADER MHAL_hdr;
    }
    
    #endregion  //Bulk

    #endregion

    
    #region Serial Host
    /// <summary>
    /// Firmware-update envelope: type, signature, then the header and the 24-byte MHAL_FWUPDATE
    /// descriptor.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER_FIRMWARE
    {
        public eMHAL_MSG_TYPE      MHAL_msgType;
        public UInt32               MHAL_signature;
        public MHAL_DHSP_FIRMWARE  msg;
    }

    
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_FIRMWARE
    {
        public MHAL_HEADER      MHAL_hdr;
        public MHAL_FWUPDATE    fwupdate;
    }
    
    /// <summary>
    /// 24 bytes with Pack = 1: FWType (1), three 4-byte version unions (12), crc32 and totalLen
    /// (8), lockFwPackage (1) and two private filler bytes (2).
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_FWUPDATE
    {
        public Byte              FWType;
        public MHAL_FIRMWARE_VERSION_UNION      version;
        public MHAL_FIRMWARE_VERSION_UNION      compatibilityMin;
        public MHAL_FIRMWARE_VERSION_UNION      compatibilityMax;
        public UInt32            crc32;
        public UInt32            totalLen;
        public Byte	            lockFwPackage;
        /// <summary>
        /// Private, so outside code cannot set them; they only keep the struct at 24 bytes.
        /// </summary>
        Byte	        UnUsed2;
        Byte	        UnUsed3;
    }
    
    /// <summary>
    /// Four-byte overlay of several version formats: lock firmware as YY/MM/DD/REV, RF as X.Y, zb
    /// as X.Y.Z and hub as major.minor; the shorter views leave the upper bytes untouched.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal struct MHAL_FIRMWARE_VERSION_UNION
    {
        [FieldOffset(0)]
        public Byte  lockFWVerYY;
        [FieldOffset(1)]
        public Byte  lockFWVerMM;
        [FieldOffset(2)]
        public Byte  lockFWVerDD;
        [FieldOffset(3)]
        public Byte  lockFWVerREV;

        /// <summary>
        /// The RF, zb and hub views reuse the low bytes of the lock view. For example,
        /// hubVersionMajor = 1 and hubVersionMinor = 23 read back as lockFWVerYY = 1 and
        /// lockFWVerMM = 23.
        /// </summary>
        [FieldOffset(0)]
        public Byte  RFFWVerX;
        [FieldOffset(1)]
        public Byte  RFFWVerY;

        [FieldOffset(0)]
        public Byte  zbFWVerX;
        [FieldOffset(1)]
        public Byte  zbFWVerY;
        [FieldOffset(2)]
        public Byte  zbFWVerZ;

        [FieldOffset(0)]
        public Byte   hubVersionMajor;
        [FieldOffset(1)]
        public Byte   hubVersionMinor;

        /// <summary>
        /// Spans all four bytes, so one assignment sets every view at once; on a little-endian host
        /// 0x04030201 reads as YY = 1, MM = 2, DD = 3, REV = 4.
        /// </summary>
        [FieldOffset(0)]
        public UInt32   beginUpdate; // Dummy structure used only for initialization and for begin/end transfer reporting
    }

    
    /// <summary>
    /// Hub statistics envelope; its body follows MHAL_HUBSTATS_STATUS with 86 pad bytes.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER_HUBSTATS_STATUS
    {
        public eMHAL_MSG_TYPE          MHAL_msgType;
         public UInt32  MHAL_signature;
         public MHAL_DHSP_BULK_HUBSTATS_STATUS  msg;
    }

    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_HUBSTATS_STATUS
    {
        public MHAL_HEADER MHAL_hdr;
        public MHAL_HUBSTATS_STATUS hubStatsStatus;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 86, ArraySubType = UnmanagedType.U1)]
        public Byte[] pad;
    }


    /// <summary>
    /// Firmware status envelope around a body made of the header, the status block and 84 pad
    /// bytes.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER_FIRMWARE_STATUS
    {
        public eMHAL_MSG_TYPE            MHAL_msgType;
        public UInt32                    MHAL_signature;
        public MHAL_DHSP_BULK_FIRMWARE_STATUS msg;
    }

    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_FIRMWARE_STATUS
    {
        public MHAL_HEADER          MHAL_hdr;
        public MHAL_FIRMWARE_STATUS firmwareStatus;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 84, ArraySubType = UnmanagedType.U1)]
        public Byte[] pad;
    }

    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_FIRMWARE_STATUS
    {
        /// <summary>
        /// Always marshals exactly 32 MHAL_LOCK_VERSION entries, whatever numDevices holds; the hub
        /// date, count and version bytes come after them.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32, ArraySubType = UnmanagedType.Struct)]
        public MHAL_LOCK_VERSION[] data;
        public UInt32   hubDate;
        public UInt16   numDevices;
        public Byte     majorVer;
        public Byte     minorVer;
    }

    /// <summary>
    /// Extended firmware status envelope; its body pads the status block with 40 bytes.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER_FIRMWARE_XSTATUS
    {
        public eMHAL_MSG_TYPE           MHAL_msgType;
        public UInt32                   MHAL_signature;
        public MHAL_DHSP_BULK_FIRMWARE_XSTATUS msg;
    }
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_FIRMWARE_XSTATUS
    {
        public MHAL_HEADER          MHAL_hdr;
        public MHAL_FIRMWARE_XSTATUS        firmwareXStatus;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 40, ArraySubType = UnmanagedType.U1)]
        public  Byte[]     pad ;
    }

    /// <summary>
    /// Extended status: only 10 version entries, then the same hub date, count and version fields,
    /// then three pairs of single-byte version numbers.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_FIRMWARE_XSTATUS
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 10, ArraySubType = UnmanagedType.Struct)]
        public MHAL_LOCK_XVERSION[] data;
        public UInt32   hubDate;
        public UInt16   numDevices;
        public Byte     majorVer;
        public Byte     minorVer;
        //HubFW 1.23 onwards stuffs
        public Byte     AVRV1;  //V1
        public Byte     AVRV2;  //V2
        public Byte     BootV1; //V1
        public Byte     BootV2; //V2
        public Byte     EmberV1;
        public Byte     EmberV2;

    }

    /// <summary>
    /// Metadata envelope; its body carries the header alone.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_SER_METADATA_ATTRIBUTS
    {
        public eMHAL_MSG_TYPE            MHAL_msgType;
        public UInt32                    MHAL_signature;
        public MHAL_DHSP_BULK_METADATA_ATTRIBUTS msg;
    }

    /// <summary>
    /// Commissioning envelope around the padded MHAL_DHSP_BULK_HUB_COMMISSION body.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_SER_HUB_COMMISSION
    {
        public eMHAL_MSG_TYPE MHAL_msgType;

        public UInt32 MHAL_signature;

        public MHAL_DHSP_BULK_HUB_COMMISSION msg;
    }

    /// <summary>
    /// Device-status envelope around the 568-byte MHAL_DHSP_BULK_DEVICES body.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_SER_DEVICES
    {
        public eMHAL_MSG_TYPE MHAL_msgType;

        public UInt32 MHAL_signature;

        public MHAL_DHSP_BULK_DEVICES msg;
    }

    /// <summary>
    /// Audit envelope around the 504-byte MHAL_DHSP_BULK_AUDITS body.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_BULK_SER_AUDITS
    {
        public eMHAL_MSG_TYPE MHAL_msgType;

        public UInt32 MHAL_signature;

        public MHAL_DHSP_BULK_AUDITS msg;
    }

    /// <summary>
    /// 15 bytes: externalID at 0–3, eventFilter at 4–7, hubMAC1 to hubMAC6 in order at 8–13, and
    /// flags at 14.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal struct MHAL_DEVICE_ASSIGN
    {
        [FieldOffset(0)]
        public UInt32 externalID;
        [FieldOffset(4)]
        public UInt32 eventFilter;
        [FieldOffset(8)]
        public Byte hubMAC1;
        [FieldOffset(9)]
        public Byte hubMAC2;
        [FieldOffset(10)]
        public Byte hubMAC3;
        [FieldOffset(11)]
        public Byte hubMAC4;
        [FieldOffset(12)]
        public Byte hubMAC5;
        [FieldOffset(13)]
        public Byte hubMAC6;
        [FieldOffset(14)]
        public Byte flags;
    }

    /// <summary>
    /// A 13-byte entry; devStatus at offset 5 and lastComm at offset 9 are unaligned 4-byte fields,
    /// which explicit offsets allow.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal struct MHAL_DEVICE_INFO
    {
        [FieldOffset(0)]
        public UInt16 deviceID;
        [FieldOffset(2)]
        public Byte deviceType;
        [FieldOffset(3)]
        public Byte pendingMsgs;
        [FieldOffset(4)]
        public Byte commStatus;
        [FieldOffset(5)]
        public UInt32 devStatus;
        [FieldOffset(9)]
        public UInt32 lastComm;
    }

    /// <summary>
    /// The hub fields take 12 bytes (date 4, count 2, two version bytes, status 4), so deviceInfo
    /// starts at offset 12 and its 32 entries end at 428.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DEVICE_STATUS
    {
        [MarshalAs(UnmanagedType.U4)]
        public UInt32 hubDate;

        [MarshalAs(UnmanagedType.U2)]
        public UInt16 numDevices;

        [MarshalAs(UnmanagedType.U1)]
        public Byte majorVer;

        [MarshalAs(UnmanagedType.U1)]
        public Byte minorVer;

        [MarshalAs(UnmanagedType.U4)]
        public UInt32 hubStatus;
        
        /// <summary>
        /// Always 32 entries on the wire, whatever numDevices says.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 32)]
        public MHAL_DEVICE_INFO[] deviceInfo;
    }

    /// <summary>
    /// Extended transaction header; GuestStaffName occupies exactly 96 bytes in the marshaled
    /// layout whatever text it holds, and the counters and index fields follow it.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_DHSP_EXT_HEADER
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 96, ArraySubType = UnmanagedType.U1)]
        public Byte[] GuestStaffName;
        public UInt32 PMSTransNumber;
        public UInt32 MessengerTransNumber;
        public UInt32 TransType;
        public UInt16 TransRecordIndex;
        public UInt16 TransRecordQty;
        public UInt32 GracePeriod;
        public eTransOperationType TransOperationType;
        public UInt16 MessageKeyType;
        public UInt16 MessageKeyFunction;
    }
    #endregion



    /// <summary>
    /// 19 bytes with two overlapping pairs: LockID and PolicyTimestamp share bytes 0–3,
    /// ConfigTimestamp and PublicKeyTimestamp share bytes 4–7; HRLTimestamp is at 8 and buf holds 7
    /// bytes from offset 12.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    public struct LockStatusDescriptor
    {
         /// <summary>
         /// The same bits are read signed through LockID and unsigned through PolicyTimestamp, so
         /// 0xFFFFFFFF reads as -1 through LockID.
         /// </summary>
         [FieldOffset(0)]   public Int32 LockID;
         [FieldOffset(0)]   public UInt32 PolicyTimestamp;
         [FieldOffset(4)]   public UInt32 ConfigTimestamp;
         [FieldOffset(4)]   public UInt32 PublicKeyTimestamp;
         [FieldOffset(8)]   public UInt32 HRLTimestamp;

        [FieldOffset(12)][MarshalAs(UnmanagedType.ByValArray, SizeConst = 7)]
        public Byte[] buf;
    }

    /// <summary>
    /// EventCode and ReasonCode sit at 12 and 13, then two bytes belong to no field before
    /// CredentialId starts at 16, so the record spans 23 bytes.
    /// </summary>
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    public struct LockAuditDescriptoreXP
    {
        public const int AUDIT_CREDENTIALID_SIZE = 7;

        [FieldOffset(0)]
        public UInt32 Timestamp;

        [FieldOffset(4)]
        public Int32 SeqNb;

        [FieldOffset(8)]
        public Int32 TransactionId;

        [FieldOffset(12)]
        public Byte EventCode;

        [FieldOffset(13)]
        public Byte ReasonCode;

        [FieldOffset(16)]
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = AUDIT_CREDENTIALID_SIZE, ArraySubType = UnmanagedType.U1)]
        public Byte[] CredentialId;
    }

     /// <summary>
     /// Same fields as LockAuditDescriptoreXP but laid out sequentially with no gap: CredentialId
     /// starts at 14, giving 21 bytes, so the two layouts do not match over the same buffer.
     /// </summary>
     [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct LockAuditDescriptor
    {
        public const int AUDIT_CREDENTIALID_SIZE = 7;

        [MarshalAs(UnmanagedType.I4)]
        public UInt32 Timestamp;

        [MarshalAs(UnmanagedType.I4)]
        public Int32 SeqNb;

        [MarshalAs(UnmanagedType.I4)]
        public Int32 TransactionId;

        [MarshalAs(UnmanagedType.I1)]
        public Byte EventCode;

        [MarshalAs(UnmanagedType.I1)]
        public Byte ReasonCode;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = AUDIT_CREDENTIALID_SIZE)]
        public Byte[] CredentialId;
    }


    /// <summary>
    /// Field for field the same as LockAuditDescriptor, and also 21 bytes long.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct LockAuditDescriptorB
    {
        public const int AUDIT_CREDENTIALID_SIZE = 7;
        
        [MarshalAs(UnmanagedType.I4)]
        public UInt32 Timestamp;

        [MarshalAs(UnmanagedType.I4)]
        public Int32 SeqNb;

        [MarshalAs(UnmanagedType.I4)]
        public Int32 TransactionId;

        [MarshalAs(UnmanagedType.I1)]
        public Byte EventCode;

        [MarshalAs(UnmanagedType.I1)]
        public Byte ReasonCode;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = AUDIT_CREDENTIALID_SIZE)]
        public Byte[] CredentialId;
    }

    /// <summary>
    /// 48 bytes: four single bytes, a 4-byte Timestamp at offset 4, PmsRecord at 8–26 and
    /// LastSixAuditBlock at 27–47.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public struct MetadataAttributsDescriptor
    {
        [MarshalAs(UnmanagedType.I1)]
        public Byte MACAddress;
        
        [MarshalAs(UnmanagedType.I1)]
        public Byte Unused;

        [MarshalAs(UnmanagedType.I1)]
        public Byte TotalEventCounter;

        [MarshalAs(UnmanagedType.I1)]
        public Byte EventCounter;

        [MarshalAs(UnmanagedType.I4)]
        public UInt32 Timestamp;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 19)]
        public Byte[] PmsRecord;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 21)]
        public Byte[] LastSixAuditBlock;

        

    }



  

    /// <summary>
    /// A 20-byte date and time payload; GuestLevelsMask sits unaligned at offsets 13–16 and
    /// WakeUpInterval at 17.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit,Pack = 1)]
    internal struct MHAL_DATE_TIME_EVENT
    {
        [FieldOffset(0)] 
        public UInt32 currentTime;
        
        [FieldOffset(4)] 
        public UInt32 eDateTimeEventFilter;
        
        [FieldOffset(8)] 
        public Byte set;
        /// type GuestDoorAjarPeriodConfig, unsigned 8-bit field:The lock will enter this time in the state. Units 6 seconds sleep period (between 6 and 96 seconds)
        [FieldOffset(9)] 
        public Byte GuestDoorAjarShortPeriod;
        [FieldOffset(10)] 
        public Byte GuestDoorAjarLongPeriod;
        [FieldOffset(11)] public Byte StaffDoorAjarShortPeriod;
        [FieldOffset(12)] public Byte StaffDoorAjarLongPeriod;
        //TUBE ACCESS CONTROL
        [FieldOffset(13)] public UInt32 GuestLevelsMask;
        /// type WakeUpInterval,  unsigned 8-bit field:The lock's wake up interval. Note that this is meant to be a tradeoff between two competing requirements. On one hand, in order to save battery, the sleep period of the lock must be as high as possible (so the device can sleep most of the time). On the other hand, if the lock sleeps for multiple seconds, the communication with it is sluggish. The lock will send an announce message (ping) consistent with the wake up interval, and the hub will become unsquelched for a period consistent with the wake up interval plus a small amount of extra time to accommodate latencies. Units 6 seconds (between 7 and 48 units)
        [FieldOffset(17)] public Byte WakeUpInterval;
        /// <summary>
        /// Fills the last two bytes; MHAL_DATE_TIME_EVENT_EXTENDED puts pad1 and pad2 there
        /// instead, so both structs stay 20 bytes.
        /// </summary>
        [FieldOffset(18)] public UInt16 UTC_offset;

    }
    /// <summary>
    /// Offsets 0–17 match MHAL_DATE_TIME_EVENT, so both can describe the same 20-byte buffer; they
    /// differ only in bytes 18–19.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Explicit, Pack = 1)]
    internal struct MHAL_DATE_TIME_EVENT_EXTENDED
    {

        [FieldOffset(0)]
        public UInt32 currentTime;

        [FieldOffset(4)]
        public UInt32 eDateTimeEventFilter;

        [FieldOffset(8)]
        public Byte set;
        /// type GuestDoorAjarPeriodConfig, unsigned 8-bit field:The lock will enter this time in the state. Units 6 seconds sleep period (between 6 and 96 seconds)
        [FieldOffset(9)]
        public Byte GuestDoorAjarShortPeriod;

        [FieldOffset(10)]
        public Byte GuestDoorAjarLongPeriod;

        [FieldOffset(11)]
        public Byte StaffDoorAjarShortPeriod;

        [FieldOffset(12)]
        public Byte StaffDoorAjarLongPeriod;

        //TUBE ACCESS CONTROL
        [FieldOffset(13)]
        public UInt32 GuestLevelsMask;

        /// type WakeUpInterval,  unsigned 8-bit field:The lock's wake up interval. Note that this is meant to be a tradeoff between two competing requirements. On one hand, in order to save battery, the sleep period of the lock must be as high as possible (so the device can sleep most of the time). On the other hand, if the lock sleeps for multiple seconds, the communication with it is sluggish. The lock will send an announce message (ping) consistent with the wake up interval, and the hub will become unsquelched for a period consistent with the wake up interval plus a small amount of extra time to accommodate latencies. Units 6 seconds (between 7 and 48 units)
        [FieldOffset(17)]
        public Byte WakeUpInterval;

        /// <summary>
        /// Private filler bytes with no public access; they only keep the size at 20.
        /// </summary>
        [FieldOffset(18)]
        Byte pad1;

        [FieldOffset(19)]
        Byte pad2;
    }

    /// <summary>
    /// 18 fixed records of 26 bytes (468) followed by recCount and flags, 476 bytes in total; all
    /// 18 slots are marshaled whatever recCount holds.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_AUDITDATA
    {
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 18, ArraySubType = UnmanagedType.Struct)]
        public MHAL_AUDITREC[] records;

        [MarshalAs(UnmanagedType.U4)]
        public UInt32 recCount;

        public UInt32 flags;
    }

    /// <summary>
    /// 26 bytes: dumpType, len, a 16-bit pointer and a rec buffer that is always 22 bytes on the
    /// wire, whatever len holds.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_AUDITREC
    {
        public Byte dumpType;

        public Byte len;

        public UInt16 pointer;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 22, ArraySubType = UnmanagedType.U1)]
        public Byte[] rec;
    }

    /// <summary>
    /// A single private filler byte, so this payload marshals as one byte and has no public field
    /// to set.
    /// </summary>
    [Serializable()]
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct MHAL_GET_HUB_INFO
    {
        Byte UnUsed1 ;
    }

    
}
