/*
 * Holds identification data for door locks exchanged as attribute messages: one set of current
 * fields for a single lock, plus a list of LockInfo snapshots for several locks. On receive,
 * MapFromAttributs deserializes each attribute into the current fields. When a new
 * ESGIP_LOCK_ID_LOCK_ID or ESGIP_MSG_EOS attribute arrives with an item index above 1, the fields
 * gathered so far are copied into the list. On send, MapToAttributs first loads the list entry at
 * the item index back into the current fields, then returns the requested field with its attribute
 * type. List entries are unique by NodeID, and the duplicate check goes through a static node ID
 * shared by every instance of the class.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
using Symelor.Wireless.BLayer.WirelessTools;



namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Uses the message framing of XDHSP and overrides Init, the item count, the attribute
    /// enumeration and the two mapping methods.
    /// </summary>
    [Serializable]
    public class XDHSP_LockIdentification : XDHSP
    {
        
       
        /// <summary>
        /// Identification Session-Lock-Identification Attribute Definition
        /// </summary>
        public enum eLockIdentificationAttributes
        {
            /// <summary>
            /// Attribute IDs as carried in the message, 0x2300 to 0x230A; MapFromAttributs casts
            /// the incoming ushort ID to this enum, so an ID outside these values matches no case
            /// and is ignored without error.
            /// </summary>
            ESGIP_LOCK_ID_LOCK_ID           =0x2300,
            ESGIP_LOCK_ID_NODE_ID           =0x2301,
            ESGIP_LOCK_ID_PRODUCT_STR       =0x2302,
            ESGIP_LOCK_ID_LOCK_FW_VER   =0x2303,
            ESGIP_LOCK_ID_AVR_VER =0x2304,
            ESGIP_LOCK_ID_AVRBOOT_VER   =0x2305,
            ESGIP_LOCK_ID_EMBER_VER  =0x2306,
            ESGIP_LOCK_ID_LOCK_BOOT_VER =0x2307,
            ESGIP_LOCK_ID_CFG_TIME  =0x2308,
            ESGIP_LOCK_ID_ZIGBEE_MAC        =0x2309,
            ESGIP_LOCK_ID_FIRST_EMPTY_INDEX      =0x230A,
        };

        /// <summary>
        /// Snapshots of locks that have been received or added, kept unique by m_NodeID; the list
        /// is null until Init runs.
        /// </summary>
        private List<LockInfo>  m_LockList  = null;
        private ushort          m_LockInternalID =0;
        private ushort          m_NodeID=0;
        private string          m_ProductString =null;
        private uint            m_LockFWVersion =0;
        private ushort          m_AVRVersion =0;
        private ushort          m_AVRBootVersion =0;
        private ushort          m_EmberVersion =0;
        private ushort          m_LockBootVersion =0;
        /// <summary>
        /// Without an initializer this starts as DateTime.MinValue and stays there until a CFG_TIME
        /// attribute or the setter assigns it.
        /// </summary>
        private DateTime        m_ConfigTimeStamp;
        private ushort          m_FirstEmptyUserIndex=0;
        /// <summary>
        /// Preallocated as 8 zero bytes so the MAC copy in the add methods works before any MAC has
        /// been received; receiving a ZIGBEE_MAC attribute replaces this array.
        /// </summary>
        private byte[]    m_ZigBeeMAC = new byte[8];
        /// <summary>
        /// Static, so shared by all instances. LockExistInList writes the node ID being searched
        /// here, because IsEqualLock is a one-argument predicate for List.Find and has no other way
        /// to receive it.
        /// </summary>
        private static ushort   CurrentNodeID =0;

        /// <summary>
        /// Lock Info structure
        /// </summary>
        [Serializable]
        public class LockInfo
        {
            /// <summary>
            /// Plain copy of the current fields of one lock; FirstEmptyUserIndex has no counterpart
            /// here, so it is not kept per lock.
            /// </summary>
            public ushort           m_LockInternalID  =0;
            public ushort           m_NodeID =0;
            public string           m_ProductString =null;
            public uint             m_LockFWVersion =0;
            public ushort           m_AVRVersion =0;
            public ushort           m_AVRBootVersion =0;
            public ushort           m_EmberVersion =0;
            public ushort           m_LockBootVersion =0;
            public DateTime         m_ConfigTimeStamp;
            public byte[]     m_ZigBeeMAC;
        }


        /// <summary>
        /// Set/Get the  attributs
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            // The member chosen does not matter; only its type is used, so GetValues returns every
            // attribute ID of the enum.
            eLockIdentificationAttributes eEnum = eLockIdentificationAttributes.ESGIP_LOCK_ID_AVR_VER;
            return System.Enum.GetValues(eEnum.GetType());
        }
        public ushort LockInternalID
        {
            get { return m_LockInternalID; }
            set { m_LockInternalID = value; }
        }
        public ushort NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }
        public string ProductString
        {
            get { return m_ProductString; }
            set { m_ProductString = value; }
        }
        public UInt32 LockFWVersion
        {
            get { return m_LockFWVersion; }
            set { m_LockFWVersion = value; }
        }
        public ushort AVRVersion
        {
            get { return m_AVRVersion; }
            set { m_AVRVersion= value; }
        }
        public ushort AVRBootVersion
        {
            get { return m_AVRBootVersion; }
            set { m_AVRBootVersion= value; }
        }
        public ushort EmberVersion
        {
            get { return m_EmberVersion; }
            set { m_EmberVersion= value; }
        }
        public ushort LockBootVersion
        {
            get { return m_LockBootVersion; }
            set { m_LockBootVersion = value; }
        }
        public DateTime ConfigTimeStamp
        {
            get { return m_ConfigTimeStamp; }
            set { m_ConfigTimeStamp = value; }
        }
        public UInt16 FirstEmptyUserIndex
        {
            get { return m_FirstEmptyUserIndex; }
            set { m_FirstEmptyUserIndex = value; }
        }

        /// <summary>
        /// Getter and setter pass the array reference itself, so a caller that changes the array
        /// changes this object's MAC.
        /// </summary>
        public byte[] ZigBeeMAC
        {
            get { return m_ZigBeeMAC; }
            set { m_ZigBeeMAC = value; }
        }


        /// <summary>
        /// Constructor 
        /// </summary>
        public XDHSP_LockIdentification(eMessageClass eMessageID): base(eMessageID)
        {
            // Init creates the lock list; GetLockList and the add methods dereference m_LockList
            // and depend on this.
            Init();
        }

        
        protected override void Init()
        {
            base.Init();
            m_LockList = new List<LockInfo>();
        }
        /// <summary>
        /// Returns the lock information
        /// </summary>
        /// <returns></returns>
        public IList<LockInfo>  GetLockList()
        {
            // Returns a read-only wrapper over the live list: later additions show through it, but
            // callers cannot add or remove entries.
            return m_LockList.AsReadOnly();
        }

        /// <summary>
        /// Adds the Lock Information current lock to LockList.
        /// </summary>
        /// <returns></returns>
        public bool AddToListCurrent()
        {
            // Copies the current fields into a new LockInfo. The MAC bytes go into a fresh array,
            // so later changes to ZigBeeMAC do not alter the stored entry. Returns false when an
            // entry with the same NodeID already exists, or when any step throws, for example when
            // ZigBeeMAC has been set to null.
            bool bStatus = true;
            try
            {
                LockInfo Lock = new LockInfo();
                Lock.m_LockInternalID = this.LockInternalID;
                Lock.m_NodeID = NodeID;
                Lock.m_ProductString = this.ProductString;
                Lock.m_LockFWVersion = this.LockFWVersion;
                Lock.m_AVRVersion = this.AVRVersion;
                Lock.m_AVRBootVersion = this.AVRBootVersion;
                Lock.m_EmberVersion = this.EmberVersion;
                Lock.m_LockBootVersion = this.LockBootVersion;
                Lock.m_ConfigTimeStamp = this.ConfigTimeStamp;
                Lock.m_ZigBeeMAC = new byte[this.ZigBeeMAC.Length];
                this.ZigBeeMAC.CopyTo(Lock.m_ZigBeeMAC,0);


                // The duplicate check reads this object's NodeID, the same value just copied into
                // Lock.m_NodeID.
                if (LockExistInList() == false)
                {
                    m_LockList.Add(Lock);
                }
                else
                {
                    bStatus = false;
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockIdentification:AddToListCurrent failed: ", ex);
            }
            return bStatus;
        }

        /// <summary>
        /// Overwrites all current fields with those of ci before checking for duplicates, because
        /// LockExistInList reads NodeID from the current fields; the current fields therefore hold
        /// ci's values even when false is returned for a duplicate. The stored entry is ci itself,
        /// not a copy, so later changes to ci appear in the list. A null ci, or a ci whose
        /// m_ZigBeeMAC is null, yields false.
        /// </summary>
        public bool AddToList(LockInfo ci)
        {
            bool bStatus = true;
           
            try
            {
                if (ci == null)
                {
                    bStatus =false;
                }
                else
                {
                    this.LockInternalID = ci.m_LockInternalID;
                    this.NodeID = ci.m_NodeID;
                    this.ProductString = ci.m_ProductString;
                    this.LockFWVersion = ci.m_LockFWVersion;
                    this.AVRVersion = ci.m_AVRVersion;
                    this.AVRBootVersion = ci.m_AVRBootVersion;
                    this.EmberVersion = ci.m_EmberVersion;
                    this.LockBootVersion = ci.m_LockBootVersion;
                    this.ConfigTimeStamp = ci.m_ConfigTimeStamp;
                    this.ZigBeeMAC = new byte[ci.m_ZigBeeMAC.Length];

                    ci.m_ZigBeeMAC.CopyTo(this.ZigBeeMAC,0);


                    if (LockExistInList() == false)
                    {
                        m_LockList.Add(ci);
                    }
                    else
                    {
                        bStatus = false; ;
                    }
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockIdentification:AddToList1 failed: ", ex);
            }
            return bStatus;
        }

        /// <summary>
        /// Matches by node ID only; other fields such as LockInternalID are ignored, so two locks
        /// with the same NodeID count as the same lock.
        /// </summary>
        static bool IsEqualLock(LockInfo obj)
        {
            if (obj.m_NodeID == CurrentNodeID)
            {
                return true;
            }
            return false;
        }

       

        /// <summary>
        /// Sets the static CurrentNodeID from the current NodeID before calling Find, which makes
        /// IsEqualLock compare against the right value. For example, with NodeID 0x0012 and a
        /// stored entry whose m_NodeID is 0x0012, the method returns true. A null list counts as no
        /// match.
        /// </summary>
        private bool LockExistInList()
        {
            CurrentNodeID = NodeID;

            if( this.m_LockList != null)
            {
                if (m_LockList.Find(IsEqualLock)== null)
                {
                    return false;
                }
                return true;
            }
            return false;
        }

       
        /// <summary>
        /// Variant used while parsing: it takes the same snapshot as AddToListCurrent, but a
        /// duplicate NodeID is skipped silently and exceptions are only logged, so MapFromAttributs
        /// carries on.
        /// </summary>
        private void AddToList()
        {
            try
            {
                LockInfo Lock = new LockInfo();
                Lock.m_LockInternalID = this.LockInternalID;
                Lock.m_NodeID = NodeID;
                Lock.m_ProductString = this.ProductString;
                Lock.m_LockFWVersion = this.LockFWVersion;
                Lock.m_AVRVersion = this.AVRVersion;
                Lock.m_AVRBootVersion = this.AVRBootVersion;
                Lock.m_EmberVersion = this.EmberVersion;
                Lock.m_LockBootVersion = this.LockBootVersion;
                Lock.m_ConfigTimeStamp = this.ConfigTimeStamp;
                Lock.m_ZigBeeMAC = new byte[this.ZigBeeMAC.Length];
                this.ZigBeeMAC.CopyTo(Lock.m_ZigBeeMAC,0);

                if(LockExistInList() == false)
                {
                    m_LockList.Add(Lock);
                }
            }
            catch(Exception ex)
            {
                m_EventLog.LogError("XDHSP_LockIdentification:AddToList2 failed:", ex);
            }
        }

        /// <summary>
        /// Returns the messages Item Count
        /// </summary>
        protected override int GetMessageItemCT()
        {
            // The item count is the number of stored locks, which is 0 for an empty list; 1 is
            // returned only when the list was never created.
            if(m_LockList != null)
            {
                return m_LockList.Count;
            }
            else
            {
                return 1;
            }
        }

        /// <summary>
        /// Message Protocol de-serializes the message and map to member values
        /// </summary>
        /// <param name="ID">Attribut ID</param>
        /// <param name="oData">Data</param>
        /// <param name="iIndex">item index</param>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            // Each call maps one attribute into the current fields, and the values build up across
            // calls. A record is completed only when the next ESGIP_LOCK_ID_LOCK_ID or
            // ESGIP_MSG_EOS arrives with iIndex above 1. Any exception, such as oData not being a
            // byte array, is logged and returns false.
            bool bStatus = true;

            try
            {
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] Data = (byte[])oData;
                    object oTemp =TransactionID;
                    // Reads Marshal.SizeOf of a uint, 4 bytes, from the payload into the
                    // transaction ID.
                    DeSerialize(ref Data, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);
                    bStatus = true;
                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    //payload length need to deserialze it this time, property setting will be done at the end.
                    if (iIndex > 1)
                    {
                        // Stores the fields of the last record; when iIndex is 1 this call stores
                        // nothing, and the values stay only in the current fields.
                        AddToList(); //previous stored value
                    }
                }
                else
                {
                    switch ((eLockIdentificationAttributes)ID)
                    {
                        case eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_ID:
                            {
                                // A new lock ID starts the next record, so the fields collected
                                // for the previous record are stored before LockInternalID is
                                // overwritten. For example, with iIndex 2 the first lock is stored
                                // and the second begins.
                                if (iIndex > 1)
                                {
                                    AddToList(); //previous stored value
                                }
                                byte[] Data = (byte[])oData;
                                object tmp = LockInternalID;
                                DeSerialize(ref Data, Marshal.SizeOf(LockInternalID), LockInternalID.GetType(), ref tmp);
                                LockInternalID = Convert.ToUInt16(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_NODE_ID:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = NodeID;
                                // NodeID is the key for duplicate detection: if a record arrives
                                // without a NODE_ID attribute, it keeps the previous record's
                                // NodeID and is skipped as a duplicate when stored.
                                DeSerialize(ref Data, Marshal.SizeOf(NodeID), NodeID.GetType(), ref tmp);
                                NodeID = Convert.ToUInt16(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_PRODUCT_STR:
                            {
                                byte[] Data = (byte[])oData;
                                // Strips trailing zero bytes before decoding. For the bytes 'A'
                                // 'B' 0 0, i walks down from 3 to 1, becomes 2 after the
                                // increment, and the result is "AB". An all-zero or empty payload
                                // gives an empty string.
                                int i = Data.Length -1 ;
                                for (; i >= 0 && Data[i] == 0; i--)
                                {
                                    //empty
                                }
                                i++;
                                byte[] sData = new byte[i];
                                for (int j = 0; j< sData.Length;j++)
                                {
                                    sData[j]=Data[j];
                                }
                                // Only trailing zeros are removed; zeros in the middle are decoded
                                // as NUL characters.
                                ProductString = System.Text.Encoding.UTF8.GetString(sData);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_FW_VER:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = LockFWVersion;
                                DeSerialize(ref Data, Marshal.SizeOf(LockFWVersion), LockFWVersion.GetType(), ref tmp);
                                LockFWVersion = Convert.ToUInt32(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_AVR_VER:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = AVRVersion;
                                DeSerialize(ref Data, Marshal.SizeOf(AVRVersion), AVRVersion.GetType(), ref tmp);
                                AVRVersion = Convert.ToUInt16(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_AVRBOOT_VER:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = AVRBootVersion;
                                DeSerialize(ref Data, Marshal.SizeOf(AVRBootVersion), AVRBootVersion.GetType(), ref tmp);
                                AVRBootVersion = Convert.ToUInt16(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_EMBER_VER:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = EmberVersion;
                                DeSerialize(ref Data, Marshal.SizeOf(EmberVersion), EmberVersion.GetType(), ref tmp);
                                EmberVersion = Convert.ToUInt16(tmp);
                            }
                            break; 

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_BOOT_VER:
                            {
                                byte[] Data = (byte[])oData;
                                object tmp = LockBootVersion;
                                DeSerialize(ref Data, Marshal.SizeOf(LockBootVersion), LockBootVersion.GetType(), ref tmp);
                                LockBootVersion = Convert.ToUInt16(tmp);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_CFG_TIME:
                            {
                                byte[] Data = (byte[])oData;
                                // The timestamp arrives as a 4-byte unsigned value and
                                // ConvertToDateTime turns it into a DateTime; MapToAttributs
                                // reverses this with ConvertDateTimeToZCL.
                                UInt32 configTime = 0;
                                object tmp = configTime;
                                DeSerialize(ref Data, Marshal.SizeOf(configTime), configTime.GetType(), ref tmp);
                                configTime = Convert.ToUInt32(tmp);
                                ConfigTimeStamp = ConvertToDateTime(configTime);
                            }
                            break;

                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_FIRST_EMPTY_INDEX:
                            {
                                byte[] Data = (byte[])oData;
                                FirstEmptyUserIndex=0;
                                object tmp = FirstEmptyUserIndex;
                                DeSerialize(ref Data, Marshal.SizeOf(FirstEmptyUserIndex), FirstEmptyUserIndex.GetType(), ref tmp);
                                FirstEmptyUserIndex = Convert.ToUInt16(tmp);

                                // A received index of 0 is replaced by 10, so after this attribute
                                // FirstEmptyUserIndex never holds 0.
                                if( FirstEmptyUserIndex == 0)
                                {
                                    FirstEmptyUserIndex = 10;
                                }

                            }
                            break;


                        case XDHSP_LockIdentification.eLockIdentificationAttributes.ESGIP_LOCK_ID_ZIGBEE_MAC:
                            {
                                // ZigBeeMAC ends up referring to the incoming array itself, not a
                                // copy, with whatever length the attribute carried; the copies
                                // made in the add methods keep stored entries independent of it.
                                ZigBeeMAC = new byte[8];
                                ZigBeeMAC = (byte[])oData;
                            }
                            break;

                    }
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockIdentification:MapFromAttributs failed: ", ex);
            }
            return bStatus;
        }

        /// <summary>
        /// Message Protocol serializes the message and map to member values
        /// </summary>
        /// <param name="ID">Attribut ID</param>
        /// <param name="oData">Data</param>
        /// <param name="AType">Attribut Type</param>
        /// <param name="iIndex">item index</param>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            // Each call returns one attribute of the record at iIndex, a zero-based index into
            // m_LockList, as oData, together with its wire type in AType. IDs without a case,
            // including ESGIP_LOCK_ID_FIRST_EMPTY_INDEX, return false.
            bool bStatus = true;
            try
            {

                // When iIndex is past the end of the list, the current fields are sent as they
                // are, so a lock set only through the properties can still be sent. For example,
                // with two stored locks, iIndex 0 and 1 load them and iIndex 2 leaves the fields
                // unchanged. Loading overwrites the current fields.
                if (m_LockList != null && m_LockList.Count > iIndex)
                {
                    LockInfo tmp = m_LockList[iIndex];
                    this.LockInternalID = tmp.m_LockInternalID;
                    this.NodeID = tmp.m_NodeID;
                    this.ProductString = tmp.m_ProductString;
                    this.LockFWVersion = tmp.m_LockFWVersion;
                    this.AVRVersion = tmp.m_AVRVersion;
                    this.AVRBootVersion = tmp.m_AVRBootVersion;
                    this.EmberVersion = tmp.m_EmberVersion;
                    this.LockBootVersion = tmp.m_LockBootVersion;
                    this.ConfigTimeStamp = tmp.m_ConfigTimeStamp;
                    this.ZigBeeMAC = new byte[tmp.m_ZigBeeMAC.Length];

                    tmp.m_ZigBeeMAC.CopyTo(this.ZigBeeMAC, 0);
                }


                switch ((eLockIdentificationAttributes)ID)
                {
                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_ID:
                        oData = (object)this.LockInternalID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_NODE_ID:
                        oData = (object)this.NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_PRODUCT_STR:
                        // Encoding.UTF8.GetBytes throws on a null ProductString, and the catch
                        // turns that into a false result; no terminating zero is appended.
                        byte[] dataString = Encoding.UTF8.GetBytes(this.ProductString);
                        oData = dataString;
                        AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_FW_VER:
                        oData = (object)this.LockFWVersion;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;

                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_AVR_VER:
                         oData = (object)this.AVRVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;

                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_AVRBOOT_VER:
                        oData = (object)this.AVRBootVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;

                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_EMBER_VER:
                        oData = (object)this.EmberVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;

                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_LOCK_BOOT_VER:
                        oData = (object)this.LockBootVersion;
                       
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;

                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_CFG_TIME:
                        oData = (object)this.ConvertDateTimeToZCL(ConfigTimeStamp);
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;


                    case eLockIdentificationAttributes.ESGIP_LOCK_ID_ZIGBEE_MAC:
                        // The MAC array is handed out by reference, not copied.
                        oData = ZigBeeMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    default:
                        bStatus = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockIdentification:MapToAttributs failed: ", ex);
            }
            return bStatus;
        }

       
       
    }
}
