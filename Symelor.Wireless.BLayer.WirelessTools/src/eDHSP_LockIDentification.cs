/*
 * Decodes and encodes a lock identification message that can describe several locks. On receipt,
 * MapFromAttributs writes each attribute into one shared set of current fields, and a serial
 * number arriving at an index above 1, or the end-of-message marker, copies those fields into a
 * LockInfo entry through the private AddToList, so records are assembled one after another and
 * stored only at a boundary. Every add path rejects a record whose NodeID is already listed, using
 * LockExistInList, which sets a static key that the static IsEqualLock predicate reads. On send,
 * GetMessageItemCT reports the list count and MapToAttributs reloads the current fields from the
 * entry at the item index before returning the requested attribute. The list exists only after
 * Init, which the constructor calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Message carrying identification details for one or more locks; the ones decoded so far are
    /// kept in a list keyed by NodeID.
    /// </summary>
    [Serializable()]
    public class eDHSP_LockIdentification : eDHSP
    {
        #region Types
  
        // Define incoming messages in the structure.
        public enum eLockIdentificationAttributes
        {
            /// <summary>
            /// The ten IDs run from 0x2300 to 0x2309; both mapping methods switch on them, and
            /// ClassAttributeEnumType hands all of them to the base class.
            /// </summary>
            OSGIP_LOCK_ID_LOCK_SERIALNO = 0x2300,
            OSGIP_LOCK_ID_NODE_ID = 0x2301,
            OSGIP_LOCK_ID_LOCK_MODEL = 0x2302,
            OSGIP_LOCK_ID_LOCK_FW_VER = 0x2303,
            OSGIP_LOCK_ID_LOCK_BOOT_VER = 0x2304,
            OSGIP_LOCK_ID_LOCK_TYPE = 0x2305,
            OSGIP_LOCK_ID_AVR_VER = 0x2306,
            OSGIP_LOCK_ID_AVRBOOT_VER = 0x2307,
            OSGIP_LOCK_ID_EMBER_VER = 0x2308,
            OSGIP_LOCK_ID_ZIGBEE_MAC = 0x2309,

        }

        #endregion
        /// <summary>
        /// One stored lock record whose public fields are copied to and from the current properties
        /// one by one; a field added here must also be copied in AddToListCurrent, both AddToList
        /// methods and MapToAttributs, or it will be dropped.
        /// </summary>
        [Serializable()]
        public class LockInfo
        {
           public byte[] m_LockSerialNumber;
           public UInt16 m_NodeID;
           public string m_LockModel;
           public string m_LockFWVersion;
           public string m_LockBootVersion;
           public byte m_LockType;
           public UInt16 m_AVRVersion;
           public UInt16 m_AVRBootVersion;
           public UInt16 m_EmberVersion;          
           public byte[] m_ZigBeeMAC;
        }

        #region Data members & properties
        /// <summary>
        /// Holds at most one entry per NodeID, because every add path checks LockExistInList before
        /// adding.
        /// </summary>
        private List<LockInfo> m_LockList;
        /// <summary>
        /// Starts at 5 bytes but is replaced by whatever array a decoded or added record carries.
        /// </summary>
        private byte[] m_LockSerialNumber = new byte[5];
        private UInt16 m_NodeID;
        private string m_LockModel;
        private string m_LockFWVersion;
        private string m_LockBootVersion;
        private byte m_LockType;
        private UInt16 m_AVRVersion;
        private UInt16 m_AVRBootVersion;
        private UInt16 m_EmberVersion;
        /// <summary>
        /// Starts as eight zero bytes, so the add paths can copy it even before any MAC has been
        /// received.
        /// </summary>
        private byte[] m_ZigBeeMAC = new byte[8];
        /// <summary>
        /// Static so the static IsEqualLock predicate can read it; it is shared by every instance,
        /// so lookups from two instances at once can see each other's node ID.
        /// </summary>
        private static UInt16 CurrentNodeID;

        /// <summary>
        /// Returns every value of the attribute enum, ten IDs in all, as this class's attribute
        /// list.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eLockIdentificationAttributes iType = new eLockIdentificationAttributes();
            return Enum.GetValues(iType.GetType());
        }

        /// <summary>
        /// The setter keeps the array it is given without copying, so a caller that changes that
        /// array later also changes this object's serial number.
        /// </summary>
        public byte[] IdentLockSerialNumber
        {
            get { return m_LockSerialNumber; }
            set { m_LockSerialNumber = value; }
        }
        public UInt16 NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }
        public string LockModel
        {
            get { return m_LockModel; }
            set { m_LockModel = value; }
        }

        public string LockFWVersion
        {
            get { return m_LockFWVersion; }
            set { m_LockFWVersion = value; }
        }

        public string LockBootVersion
        {
            get { return m_LockBootVersion; }
            set { m_LockBootVersion = value; }
        }

        public byte LockType
        {
            get { return m_LockType; }
            set { m_LockType = value; }
        }

        public UInt16 AVRVersion
        {
            get { return m_AVRVersion; }
            set { m_AVRVersion = value; }
        }

        public UInt16 AVRBootVersion
        {
            get { return m_AVRBootVersion; }
            set { m_AVRBootVersion = value; }
        }

        public UInt16 EmberVersion
        {
            get { return m_EmberVersion; }
            set { m_EmberVersion = value; }
        }

        /// <summary>
        /// Like the serial number, the setter stores the caller's array itself; only the add and
        /// load paths make copies.
        /// </summary>
        public byte[] ZigBeeMAC
        {
            get { return m_ZigBeeMAC; }
            set { m_ZigBeeMAC = value; }
        }
        #endregion


        #region Contructor
		
		
        public eDHSP_LockIdentification(eMessageClass eMessageID):base(eMessageID)
        {
            Init();
        }

        #endregion
		
		
        protected override void Init()
        {
            base.Init();
            // The list is rebuilt on each Init, dropping any locks gathered before.
            m_LockList = new List<LockInfo>();
            
        }
        /// <summary>
        /// Returns a read-only wrapper over the live list, so callers see later additions but
        /// cannot add or remove; the LockInfo objects inside are the stored ones, and their public
        /// fields can still be written.
        /// </summary>
        public IList<LockInfo> GetLockList()
        {
            return m_LockList.AsReadOnly();
        }

        /// <summary>
        /// Add all item in current object
        /// </summary>
        public bool AddToListCurrent()
        {
             // Returns false either when a lock with the same NodeID is already listed or when the
             // copy throws, e.g. when the serial number or MAC is null and its Length is read.
             bool bRet = true;
             try
             {

                 LockInfo ci = new LockInfo();
                 // Arrays are copied so the stored entry does not share buffers with this object's
                 // fields.
                 ci.m_LockSerialNumber = new byte[this.IdentLockSerialNumber.Length];
                 this.IdentLockSerialNumber.CopyTo(ci.m_LockSerialNumber, 0);
                 ci.m_NodeID = this.NodeID;
                 ci.m_LockModel = this.LockModel;
                 ci.m_LockFWVersion = this.LockFWVersion;
                 ci.m_LockBootVersion = this.LockBootVersion;
                 ci.m_LockType = this.LockType;
                 ci.m_AVRVersion = this.AVRVersion;
                 ci.m_AVRBootVersion = this.AVRBootVersion;
                 ci.m_EmberVersion = this.EmberVersion;
                 ci.m_ZigBeeMAC = new byte[this.ZigBeeMAC.Length];
                 this.ZigBeeMAC.CopyTo(ci.m_ZigBeeMAC, 0);

                 // The duplicate check compares this object's NodeID, which is the same value just
                 // copied into ci.
                 if (!LockExistInList())
                 {
                     m_LockList.Add(ci);
                 }
                 else
                 {
                     bRet = false;
                 }
             }
             catch (Exception Ex)
             {
                 bRet = false;
                 m_EventLog.LogError("eDHSP_LockIdentification:AddToListCurrent failed: ", Ex);
             }
            return bRet;
        }

        /// <summary>
        /// Add a set of information in lock info list
        /// </summary>
        /// <param name="ci">LockInfo data type</param>
        public  bool AddToList(LockInfo ci)
        {
            bool bRet = true;
            try
            {
                // A null record is refused before anything is changed; the return inside try still
                // gives false.
                if (null == ci)
                {
                    bRet = false;
                    return bRet;
                }
                else
                {
                    // The given record is loaded into the current fields first so LockExistInList
                    // compares its NodeID; those fields stay set to it even when it is then
                    // rejected as a duplicate.
                    this.IdentLockSerialNumber = new byte[ci.m_LockSerialNumber.Length];
                    ci.m_LockSerialNumber.CopyTo(this.IdentLockSerialNumber, 0);
                    this.NodeID = ci.m_NodeID;
                    this.LockModel = ci.m_LockModel;
                    this.LockFWVersion = ci.m_LockFWVersion;
                    this.LockBootVersion = ci.m_LockBootVersion;
                    this.LockType = ci.m_LockType;
                    this.AVRVersion = ci.m_AVRVersion;
                    this.AVRBootVersion = ci.m_AVRBootVersion;
                    this.EmberVersion = ci.m_EmberVersion;
                    this.ZigBeeMAC = new byte[ci.m_ZigBeeMAC.Length];
                    ci.m_ZigBeeMAC.CopyTo(this.ZigBeeMAC, 0);

                    if (!LockExistInList())
                    {
                        // The caller's object itself is stored, not a copy, so later changes made
                        // through the caller's reference alter the listed entry.
                        m_LockList.Add(ci);
                    }
                    else
                    {
                        bRet = false;
                    }
                }
            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockIdentification:AddToList1 failed: ", Ex);
            }
            return bRet;
        }

        /// <summary>
        /// Matches on NodeID only; serial number and MAC are not compared.
        /// </summary>
        static bool IsEqualLock(LockInfo obj)
        {
            if (obj.m_NodeID == CurrentNodeID)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Must run after NodeID holds the value to look for, because it copies NodeID into the
        /// static key first.
        /// </summary>
        private bool LockExistInList()
        {           
            // List.Find passes only the element to its predicate, and IsEqualLock is static, so
            // the node ID to look for has to be placed in this static field before the search.
            CurrentNodeID = this.NodeID;
            // With no list nothing can match, so false lets the caller go on to add.
            if (m_LockList != null)
            {
                // Find gives the first entry whose NodeID equals the key, or null when none does.
                if (m_LockList.Find(IsEqualLock) == null)
                {
                    return false;  //so that it can be added
                }
                else
                {
                    return true;//already exists
                }
               
            }
            return false;

        }

        /// <summary>
        /// Stores the record decoded so far; a duplicate NodeID is skipped without notice.
        /// </summary>
        private void AddToList()
        {
            try
            {
                LockInfo ci = new LockInfo();
                // Same copy as AddToListCurrent; a null serial number or MAC throws here and is
                // only logged, so that record is lost and the caller is not told.
                ci.m_LockSerialNumber = new byte[this.IdentLockSerialNumber.Length];
                this.IdentLockSerialNumber.CopyTo(ci.m_LockSerialNumber, 0);
                ci.m_NodeID = this.NodeID;
                ci.m_LockModel = this.LockModel;
                ci.m_LockFWVersion = this.LockFWVersion;
                ci.m_LockBootVersion = this.LockBootVersion;
                ci.m_LockType = this.LockType;
                ci.m_AVRVersion = this.AVRVersion;
                ci.m_AVRBootVersion = this.AVRBootVersion;
                ci.m_EmberVersion = this.EmberVersion;
                ci.m_ZigBeeMAC = new byte[this.ZigBeeMAC.Length];
                this.ZigBeeMAC.CopyTo(ci.m_ZigBeeMAC, 0);
                if (!LockExistInList())
                {
                    m_LockList.Add(ci);
                }
                }
            catch (Exception Ex)
            {
                m_EventLog.LogError("eDHSP_LockIdentification:AddToList2 failed:", Ex);
            }
        }


        protected override int GetMessageItemCT()
        {
            // Each listed lock is one message item; the list is set in Init, so 1 is returned only
            // when Init has not run.
            if (null != m_LockList)
                return m_LockList.Count;
            return 1;
        }



        #region DataMapping BEGIN
        // *** Map from DHSP Attributes to other types.    
        protected override bool MapFromAttributs(UInt16 ID, //Attribut ID
             Object oData,  //Atribut Data
             UInt16 iIndex  //Zcl Index
            )
        {
            bool bRet = true;
            try
            {
                // The transaction ID comes first because its ID is not part of the lock attribute
                // enum.
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    // ZIGBEE Transaction ID.
                    Byte[] b = (Byte[])oData;
                    Object o = TransactionID;
                    // The size passed is Marshal.SizeOf of the UInt32 field, four bytes, and o
                    // starts as the current value so its type is known.
                    DeSerialize(ref b, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);
                    bRet = true;
                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    // Marker that the last lock's record is complete; iIndex is 1 here only when
                    // the message held no lock.
                    if (iIndex > 1)
                    {
                        // E.g. with two locks and iIndex above 1 at each boundary, the second
                        // lock's serial number stores the first record and this marker stores the
                        // second, which would otherwise be left only in the fields.
                        AddToList();
                    }
                    bRet = true;
                    
                }
                else
                {

                    // Any UInt16 casts to the enum without a check; an ID outside it reaches the
                    // default case.
                    eLockIdentificationAttributes _Attribut = (eLockIdentificationAttributes) ID;
                    switch (_Attribut)
                    {
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_SERIALNO:
                            {
                                // A serial number starts a new record, so for iIndex above 1 the
                                // fields of the record before it are stored first, before this
                                // value overwrites them.
                                if (iIndex > 1)
                                {
                                    AddToList();                                
                                }
                                IdentLockSerialNumber = new byte[5];
                                // The stored array is the one received, so its length follows the
                                // message, not the 5 of the line above.
                                IdentLockSerialNumber = (Byte[])oData;

                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_NODE_ID:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = NodeID;
                                // NodeID is the duplicate key, so if a later lock's record lacks
                                // this attribute it keeps the previous lock's NodeID and AddToList
                                // then drops it as a duplicate.
                                DeSerialize(ref b, Marshal.SizeOf(NodeID), NodeID.GetType(), ref o);
                                NodeID = Convert.ToUInt16(o);


                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_MODEL:
                             {
                                Byte[] b = (Byte[])oData;
                                // An empty array gives index -1 and throws on the first read,
                                // which is logged and returns false.
                                int nEndIndex = b.Length - 1;
                                // Trailing zero padding is cut before decoding; a model made of
                                // only zero bytes runs below index 0 and throws, which is logged
                                // and returns false.
                                for (; b[nEndIndex] == 0; nEndIndex--) ;
                                nEndIndex++;
                                // E.g. {0x41,0x42,0,0}: the loop stops at index 1, nEndIndex
                                // becomes 2, and two bytes are decoded.
                                byte[] truncOSGIP = new byte[nEndIndex];
                                for (int y = 0; y < truncOSGIP.Length; y++)
                                {
                                    truncOSGIP[y] = b[y];
                                }
                                Byte[] temp = truncOSGIP;
                                LockModel = Encoding.UTF8.GetString(temp);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_FW_VER:
                            {
                                // Firmware and boot versions go through the same helper, which
                                // receives the raw attribute object.
                                LockFWVersion = eDSHP_Utilities.FWVersionByteToString(oData);

                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_BOOT_VER:
                            {

                                LockBootVersion = eDSHP_Utilities.FWVersionByteToString(oData);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_TYPE:
                            {
                                // The bytes are turned into hex text, then read back as a hex
                                // number, e.g. byte 0x12 gives "12" and LockType 0x12.
                                string sVal = HexEncoder.ToString((Byte[])oData);
                                // A value above 0xFF, as from more than one nonzero byte, makes
                                // Convert.ToByte throw an OverflowException, which is logged and
                                // returns false.
                                LockType = Convert.ToByte(sVal, 16);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_AVR_VER:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = AVRVersion;
                                // Each of the three version numbers is read with Marshal.SizeOf of
                                // a UInt16, two bytes, in the same way as NodeID.
                                DeSerialize(ref b, Marshal.SizeOf(AVRVersion), AVRVersion.GetType(), ref o);
                                AVRVersion = Convert.ToUInt16(o);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_AVRBOOT_VER:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = AVRBootVersion;
                                DeSerialize(ref b, Marshal.SizeOf(AVRBootVersion), AVRBootVersion.GetType(), ref o);
                                AVRBootVersion = Convert.ToUInt16(o);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_EMBER_VER:
                            {
                                Byte[] b = (Byte[])oData;
                                Object o = EmberVersion;
                                DeSerialize(ref b, Marshal.SizeOf(EmberVersion), EmberVersion.GetType(), ref o);
                                EmberVersion = Convert.ToUInt16(o);
                            }
                            break;
                        case eLockIdentificationAttributes.OSGIP_LOCK_ID_ZIGBEE_MAC:
                            {
                                // The received array replaces this buffer, so the stored MAC keeps
                                // the received length.
                                ZigBeeMAC = new byte[8];
                                ZigBeeMAC = (Byte[])oData;
                            }
                            break;
                        default:
                            // Unknown IDs are ignored and still return true.
                            break;

                    }
                }

            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockIdentification:MapFromAttributs failed: ", Ex);
            }
            return bRet;
        }

        protected override bool MapToAttributs(UInt16 ID, //Attribut ID
            ref Object oData,   //Atribut Data
            ref eAttributeTypes AType,    //Attribut Type
            UInt16 iIndex  //Zcl Message Index
            )
        {
            bool bRet = true;
            try
            {
                // Loads the entry at iIndex into the fields first so each item of a multi-lock
                // message reports its own lock; if iIndex is past the list, the current field
                // values are sent instead.
                if (m_LockList != null)
                {
                    if (m_LockList.Count > iIndex)
                    {
                        // Here iIndex is used as a zero-based list position, e.g. iIndex 0 loads
                        // the first stored lock.
                        LockInfo ci = m_LockList[iIndex];
                        // Arrays are copied so later writes to the current fields leave the stored
                        // entry unchanged; strings are shared, which cannot alter the entry since
                        // strings are immutable.
                        IdentLockSerialNumber = new byte[ci.m_LockSerialNumber.Length];
                        ci.m_LockSerialNumber.CopyTo(IdentLockSerialNumber, 0);
                        NodeID = ci.m_NodeID;
                        LockModel = ci.m_LockModel;
                        LockFWVersion = ci.m_LockFWVersion;
                        LockBootVersion = ci.m_LockBootVersion;
                        LockType = ci.m_LockType;
                        AVRVersion = ci.m_AVRVersion;
                        AVRBootVersion = ci.m_AVRBootVersion;
                        EmberVersion = ci.m_EmberVersion;
                        ZigBeeMAC = new byte[ci.m_ZigBeeMAC.Length];
                        ci.m_ZigBeeMAC.CopyTo(ZigBeeMAC, 0);
                    }
                }
                // An ID outside the enum reaches the default case and returns false so the
                // attribute can be skipped.
                eLockIdentificationAttributes _Attribut = (eLockIdentificationAttributes)ID;
                switch (_Attribut)
                {
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_SERIALNO:
                        {
                            // The field's own array is returned, not a copy, so a caller that
                            // changes oData changes this object's serial number; the MAC case
                            // below works the same way.
                            oData = IdentLockSerialNumber;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_NODE_ID:
                        {
                            // NodeID is sent as a 16-bit unsigned value, matching the two bytes
                            // read on receipt.
                            oData = NodeID;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;

                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_MODEL:
                        {
                            // A null string field throws here, which is logged and returns false.
                            byte[] myBytes = Encoding.UTF8.GetBytes(LockModel);
                            oData = myBytes;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_FW_VER:
                        {
                            // The firmware and boot version strings stay null until received or
                            // loaded from the list, and a null one throws here in the same way as
                            // the model.
                            byte[] myBytes = Encoding.UTF8.GetBytes(LockFWVersion);
                            oData = myBytes;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;

                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_BOOT_VER:
                        {
                            byte[] myBytes = Encoding.UTF8.GetBytes(LockBootVersion);
                            oData = myBytes;
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;

                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_LOCK_TYPE:
                        {
                            // LockType is sent as one unsigned byte, the same width it was parsed
                            // into on receipt.
                            oData = LockType;
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_AVR_VER:
                        {
                            oData = AVRVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_AVRBOOT_VER:
                        {
                            oData = AVRBootVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;
                    case eLockIdentificationAttributes.OSGIP_LOCK_ID_EMBER_VER:
                        {
                            oData =EmberVersion;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        break;
                   case eLockIdentificationAttributes.OSGIP_LOCK_ID_ZIGBEE_MAC:
                        {
                            oData = ZigBeeMAC;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        }
                        break;
                    default:
                        // Unknown IDs set false without logging, unlike a thrown exception, which
                        // is also logged.
                        bRet = false;
                        break;
                }
            }
            catch (Exception Ex)
            {
                bRet = false;
                m_EventLog.LogError("eDHSP_LockIdentification:MapToAttributs failed: ", Ex);
            }
            return bRet;

        }
        #endregion
        

    }
}
