/*
 * Carries a lock audit record as three message attributes: a 16-bit count, a variable-length data
 * blob and a 32-bit CRC of that blob. MapFromAttributs decodes each incoming attribute into a
 * field, and MapToAttributs returns a field with its attribute type, always as a single message
 * item. Assigning the blob through LockAuditData recomputes the CRC, so the CRC field ends up
 * holding whichever came last, the computed value or a received one.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region eDHSP_LockAudit Definition

    [Serializable]
    public class eDHSP_LockAudit : eDHSP
    {
        #region eLockAuditAttrib Enuim
        /// <summary>
        /// The three attribute IDs, 0x2500 to 0x2502; ClassAttributeEnumType hands them to the base
        /// class and both Map methods switch on them, so a new ID needs a case in each.
        /// </summary>
        public enum eLockAuditAttributes
        {
            OSGIP_LOCK_AUDIT_COUNT = 0x2500,
            OSGIP_LOCK_AUDIT_DATA = 0x2501,
            OSGIP_LOCK_AUDIT_BLOB_CRC32 = 0x2502
        };
        #endregion
        
        #region Class Constructors
        /// <summary>
        /// Init only runs the base initialisation; there is no list here because each message
        /// carries a single audit record.
        /// </summary>
        public eDHSP_LockAudit(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }
        #endregion Class Constructors


        #region Classs Properties
        public UInt16 LockAuditCount
        {
            get
            {
                return (m_LockAuditCount);
            }
            set
            {
                m_LockAuditCount = value;
            }
        }
        public byte[] LockAuditData
        {
            get
            {
                return (m_LockAuditData);
            }
            set
            {
                m_LockAuditData = value;
                // A new blob resets the CRC: null gives 0, otherwise CRCFirmware32.computeCRC32
                // runs over the array with a starting value of 0. The array is stored by
                // reference, not copied.
                m_BlobCRC32 = (value == null) ? 0 : CRCFirmware32.computeCRC32(0, ref value);
            }
        }

        #endregion Classs Properties

        #region Class Class Fiellds
        private UInt16 m_LockAuditCount;               //message attribute
        private byte[] m_LockAuditData;                //message attribute variable length
        private UInt32 m_BlobCRC32;
        #endregion Class Class Fiellds

        #region Method Overrides
        /// <summary>
        /// Returns the values of the attribute enumeration of this class
        /// </summary>
        /// <returns></returns>
        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eLockAuditAttributes));
        }

        protected override void Init()
        {
            base.Init();
        }


        /// <summary>
        /// Defines the list iteration count when create messages from list of items
        /// </summary>
        /// <returns></returns>
        protected override int GetMessageItemCT()
        {
            // One item per message, which is why MapToAttributs ignores iIndex.
            return (1);
        }


        /// <summary>
        /// Converts the device matric data to cooresponding message item for this layer
        /// </summary>
        /// <param name="ID"></param>
        /// <param name="oData"></param>
        /// <param name="iIndex"></param>
        /// <returns></returns>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bRtn = true;
            try
            {
                //Indicate this is an ESGIP class id
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    byte[] bResults = (byte[])oData;   //serialized object
                    object oTransactionID = TransactionID;
                    // Marshal.SizeOf of the boxed UInt32 gives 4, so four bytes are decoded into
                    // the transaction ID.
                    DeSerialize(ref bResults, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransactionID);
                    TransactionID = Convert.ToUInt32(oTransactionID); //cast as the appropriate type
                    bRtn = true;
                }
                else
                {
                    switch ((eLockAuditAttributes)ID)
                    {
                        case eLockAuditAttributes.OSGIP_LOCK_AUDIT_COUNT:
                            byte[] bResults3 = (byte[])oData;   //serialized object
                            object oLockAuditCount = LockAuditCount;
                            // Two bytes are decoded, the size of the UInt16 count.
                            DeSerialize(ref bResults3, Marshal.SizeOf(LockAuditCount), LockAuditCount.GetType(), ref oLockAuditCount);
                            LockAuditCount = Convert.ToUInt16(oLockAuditCount); //cast as the appropriate type
                            break;
                        case eLockAuditAttributes.OSGIP_LOCK_AUDIT_DATA:
                            // Going through the property recomputes m_BlobCRC32, so a CRC
                            // attribute that came earlier in the same stream is replaced here.
                            LockAuditData = (byte[])oData;
                            break;
                        case eLockAuditAttributes.OSGIP_LOCK_AUDIT_BLOB_CRC32:
                            byte[] bResults2 = (byte[])oData;   //serialized object
                            object oBlobCRC32 = m_BlobCRC32;
                            DeSerialize(ref bResults2, Marshal.SizeOf(m_BlobCRC32), m_BlobCRC32.GetType(), ref oBlobCRC32);
                            // Stored as received, in place of the CRC the LockAuditData setter
                            // computed. Nothing in this class compares the two.
                            m_BlobCRC32 = Convert.ToUInt32(oBlobCRC32); //cast as the appropriate type
                            break;
                        default:
                            // Unknown IDs are skipped and the call still returns true.
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                bRtn = false;
                m_EventLog.LogError("eDHSP_LockAudit:MapFromAttributs failed: ", e);
            }
            return bRtn;
        }

        /// <summary>
        /// Returns the current field for ID with its attribute type; iIndex is not used since there
        /// is only one item.
        /// </summary>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRtn = true;
            try
            {
                //Map commandID into stream
                switch ((eLockAuditAttributes)ID)
                {
                    case eLockAuditAttributes.OSGIP_LOCK_AUDIT_COUNT:
                        oData = LockAuditCount;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eLockAuditAttributes.OSGIP_LOCK_AUDIT_DATA:
                        // May be null when no blob was set; it is sent under the custom blob type
                        // rather than a ZCL one.
                        oData = LockAuditData;
                        AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
                        break;
                    case eLockAuditAttributes.OSGIP_LOCK_AUDIT_BLOB_CRC32:
                        oData = m_BlobCRC32;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    default:
                        // IDs outside eLockAuditAttributes return false.
                        bRtn = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bRtn = false;
                m_EventLog.LogError("eDHSP_LockAudit:MapToAttributs failed: ", e);
            }
            return bRtn;
        }
        #endregion Method Overrides
    }
    #endregion eDHSP_LockAudit Definition
}
