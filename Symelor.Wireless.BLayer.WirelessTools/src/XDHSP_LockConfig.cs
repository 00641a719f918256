/*
 * Holds one lock configuration blob with its time stamp and CRC-32, and maps it to and from
 * numbered attributes exchanged with the lock. SetLockConfig fills the outgoing side: it copies
 * the blob, stores the time in its ZCL uint form and computes the CRC over the copy.
 * MapToAttributs is then asked for one attribute ID at a time and hands back the field with its
 * wire type. MapFromAttributs does the reverse for received byte arrays, and also fills the node
 * ID, which only ever comes in. Because the time stamp is kept as a uint, every DateTime read or
 * write goes through the base class's ZCL conversions.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Data.SqlClient;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    // lock configuration exchanged with the lock
    [Serializable()]
    public class XDHSP_LockConfig : XDHSP
    {
        /// <summary>
        /// Attribute IDs this message carries. Both transaction-ID paths, this 0xF000 code and the
        /// global one, end up in TransactionID.
        /// </summary>
        public enum eLockConfigAttributes : int
        {
            ESGIP_LOCK_NODE_ID = 0x1000,
            ESGIP_LOCK_CONFIG_TIME = 0x1001,
            ESGIP_LOCK_CONFIG_BLOB_CRC32 = 0x1003,

            ESGIP_LOCK_CONFIG_TRANS_ID = 0xF000,
            ESGIP_LOCK_CONFIG_DATA = 0x1002,
        };

        // Send
        ushort m_DoorID;

        bool m_bFullProgramming = true;
        public ushort DoorID
        {
            get { return m_DoorID; }
            set { m_DoorID = value; }
        }
        public bool bFullProgramming
        {
            get { return m_bFullProgramming; }
            set { m_bFullProgramming = value; }
        }
        /// <summary>
        /// Time stamp in ZCL uint form. The CfgTimeStamp property converts on every get and set, so
        /// a DateTime written and then read back passes through both conversions.
        /// </summary>
        uint m_CfgTimeStamp;
        public DateTime CfgTimeStamp
        {
            get
            {
                // If the stored value cannot be converted, the error is logged and
                // DateTime.MinValue is returned instead of an exception.
                try
                {
                    return this.ConvertToDateTime(m_CfgTimeStamp);
                }
                catch (Exception exp)
                {
                    m_EventLog.LogError(exp);
                }
                return DateTime.MinValue;
            }
            set { m_CfgTimeStamp = this.ConvertDateTimeToZCL(value); }

        }
        /// <summary>
        /// Configuration blob. It is never null after construction: the constructor puts a one-byte
        /// zero array here, and later writes only replace it with copies.
        /// </summary>
        byte[] m_LockCfgData;

        /// <summary>
        /// CRC-32 of m_LockCfgData as set by SetLockConfig, or the value received in a BLOB_CRC32
        /// attribute. Receiving new DATA does not recompute it.
        /// </summary>
        uint m_BlobCRC32;

        // Receive
        ushort m_NodeID;

        /// <summary>
        /// Enum.GetValues returns a fresh array sorted by value: 0x1000, 0x1001, 0x1002, 0x1003,
        /// 0xF000. The five writes overwrite it in place to NODE_ID, CONFIG_TIME, TRANS_ID,
        /// BLOB_CRC32, DATA. The returned order is therefore this fixed one rather than numeric
        /// order, with DATA last.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            eLockConfigAttributes eAttributeSelected = eLockConfigAttributes.ESGIP_LOCK_CONFIG_TIME;

            System.Array arAttribCodes = Enum.GetValues(eAttributeSelected.GetType());
            arAttribCodes.SetValue(eLockConfigAttributes.ESGIP_LOCK_NODE_ID, 0);
            arAttribCodes.SetValue(eLockConfigAttributes.ESGIP_LOCK_CONFIG_TIME, 1);
            arAttribCodes.SetValue(eLockConfigAttributes.ESGIP_LOCK_CONFIG_TRANS_ID, 2);
            arAttribCodes.SetValue(eLockConfigAttributes.ESGIP_LOCK_CONFIG_BLOB_CRC32, 3);
            arAttribCodes.SetValue(eLockConfigAttributes.ESGIP_LOCK_CONFIG_DATA, 4);

            return arAttribCodes;
        }

        public XDHSP_LockConfig(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
            // Start with a one-byte zero blob so the DATA attribute has a non-null array before
            // SetLockConfig is called.
            m_LockCfgData = new byte[1];
            m_LockCfgData[0] = 0;
        }

        protected override void Init()
        {
            base.Init();
        }


        /// <summary>
        /// A null blob is ignored and leaves data, time and CRC as they were. Otherwise the bytes
        /// are copied, so later changes to the caller's array do not reach this message. The CRC is
        /// computed over that copy with seed 0, and the time stamp is not part of it.
        /// </summary>
        public void SetLockConfig(byte[] LockCfgData, DateTime dtCfgTime)
        {
            if (LockCfgData != null)
            {
                m_LockCfgData = new byte[LockCfgData.Length];
                LockCfgData.CopyTo(m_LockCfgData, 0);
                CfgTimeStamp = dtCfgTime;
                m_BlobCRC32 = CRCFirmware32.computeCRC32(0, ref m_LockCfgData);
            }
        }


        protected override int GetMessageItemCT()
        {
            return 1;   // 1 Item, 1 Attribut
        }

        /// <summary>
        /// Decodes one received attribute into its field. The result starts true, so IDs this class
        /// does not know fall to default and still report success. Only an exception, such as oData
        /// not being a byte array, returns false, and it is logged.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, Object oData, ushort iIndex)
        {
            bool bMapCompleted = true;
            try
            {
                // Convert Transaction ID
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] btTransData = (byte[])oData;
                    object oTransactionID = TransactionID;
                    // Marshal.SizeOf of a uint is 4, so four bytes are read for the transaction
                    // ID.
                    DeSerialize(ref btTransData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransactionID);
                    TransactionID = Convert.ToUInt32(oTransactionID);

                    bMapCompleted = true;
                }
                else
                {
                    switch ((eLockConfigAttributes)ID)
                    {
                        case eLockConfigAttributes.ESGIP_LOCK_CONFIG_BLOB_CRC32:
                            byte[] btBlobCRC32 = (byte[])oData;
                            object oBlobCRC32 = m_BlobCRC32;
                            DeSerialize(ref btBlobCRC32, Marshal.SizeOf(m_BlobCRC32), m_BlobCRC32.GetType(), ref oBlobCRC32);
                            m_BlobCRC32 = Convert.ToUInt32(oBlobCRC32);
                            bMapCompleted = true;
                            break;
                        case eLockConfigAttributes.ESGIP_LOCK_CONFIG_TRANS_ID:
                            byte[] btTransID = (byte[])oData;
                            object oTransID = TransactionID;
                            DeSerialize(ref btTransID, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransID);
                            TransactionID = Convert.ToUInt32(oTransID);
                            bMapCompleted = true;
                            break;
                        case eLockConfigAttributes.ESGIP_LOCK_CONFIG_DATA:
                            byte[] btLockCfgData = (byte[])oData;
                            // The blob is copied rather than kept by reference, and the stored CRC
                            // is left as it was.
                            m_LockCfgData = new byte[btLockCfgData.Length];
                            btLockCfgData.CopyTo(m_LockCfgData, 0);
                            bMapCompleted = true;
                            break;
                        case eLockConfigAttributes.ESGIP_LOCK_CONFIG_TIME:
                            byte[] btTime = (byte[])oData;
                            uint uiTimeZCLM = 0;
                            object oTimeZCLM = uiTimeZCLM;
                            DeSerialize(ref btTime, Marshal.SizeOf(uiTimeZCLM), uiTimeZCLM.GetType(), ref oTimeZCLM);
                            uiTimeZCLM = Convert.ToUInt32(oTimeZCLM);
                            // The ZCL uint is turned into a DateTime, and the setter turns it back
                            // into the uint, so the stored value goes through both conversions.
                            CfgTimeStamp = this.ConvertToDateTime(uiTimeZCLM);
                            bMapCompleted = true;
                            break;
                        case eLockConfigAttributes.ESGIP_LOCK_NODE_ID:
                            // The node ID is two bytes and is only filled from received data.
                            byte[] btNodeID = (byte[])oData;
                            ushort uNodeID = 0;
                            object oNodeID = uNodeID;
                            DeSerialize(ref btNodeID, Marshal.SizeOf(uNodeID), uNodeID.GetType(), ref oNodeID);
                            m_NodeID = Convert.ToUInt16(oNodeID);
                            bMapCompleted = true;
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_LockConfig:MapFromAttributs failed: ", exp);
            }
            return bMapCompleted;
        }


        /// <summary>
        /// Hands back the field for one attribute ID together with its wire type. The result starts
        /// false, so an ID outside the enum returns false and leaves oData and AType untouched.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref Object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bMapCompleted = false;

            try
            {
                switch ((eLockConfigAttributes)ID)
                {
                    case eLockConfigAttributes.ESGIP_LOCK_NODE_ID:
                        oData = m_NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        bMapCompleted = true;
                        break;
                    case eLockConfigAttributes.ESGIP_LOCK_CONFIG_BLOB_CRC32:
                        oData = m_BlobCRC32;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapCompleted = true;
                        break;
                    case eLockConfigAttributes.ESGIP_LOCK_CONFIG_TRANS_ID:
                        oData = TransactionID;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        bMapCompleted = true;
                        break;
                    case eLockConfigAttributes.ESGIP_LOCK_CONFIG_DATA:
                        // The stored array itself is returned, not a copy.
                        oData = m_LockCfgData;
                        AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
                        bMapCompleted = true;
                        break;
                    case eLockConfigAttributes.ESGIP_LOCK_CONFIG_TIME:
                        {
                            // CfgTimeStamp is converted back to ZCL form. If its getter failed it
                            // yields DateTime.MinValue, and that value is what gets converted.
                            oData = this.ConvertDateTimeToZCL(CfgTimeStamp);
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bMapCompleted = true;
                            break;
                        }
                    default:
                        break;
                }

            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_LockConfig:MapToAttributs failed: ", exp);
            }
            return bMapCompleted;
        }
    }
}
