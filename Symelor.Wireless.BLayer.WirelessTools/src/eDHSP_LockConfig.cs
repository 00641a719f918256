/*
 * Carries a lock configuration blob together with its CRC32 and a transaction ID, and converts
 * these fields to and from the numbered attributes used by the eDHSP base message. SetLockConfig
 * stores a copy of the blob and computes its CRC32. MapFromAttributs fills the fields from
 * incoming attribute data, and MapToAttributs hands each field back with its attribute type. Init
 * runs from the constructor and leaves a one-byte zero blob, so the data field is not null before
 * a configuration is set.
 */
using System;
using System.Collections.Generic;

using System.Runtime.InteropServices;
using System.Xml.Serialization;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable()]
    public class eDHSP_LockConfig : eDHSP
    {
        #region Enums
        public enum eLockConfigAttributes
        {
            OSGIP_LOCK_CONFIG_BLOB_CRC32 = 0x1000,
            OSGIP_LOCK_CONFIG_TRANS_ID = 0xF000,
            OSGIP_LOCK_CONFIG_DATA = 0x1001
        }
        #endregion

        #region Variable
        private uint m_BlobCRC32;
        private byte[] m_LockCfgData;
        #endregion

        #region BaseClass implementation
        /// <summary>
        /// Enum.GetValues sorts by numeric value, giving CRC32 (0x1000), DATA (0x1001), TRANS_ID
        /// (0xF000); the three SetValue calls rewrite the array as CRC32, TRANS_ID, DATA, which is
        /// the declaration order.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            Array B_EnumArray = Enum.GetValues(typeof(eLockConfigAttributes));
            B_EnumArray.SetValue(eLockConfigAttributes.OSGIP_LOCK_CONFIG_BLOB_CRC32, 0);
            B_EnumArray.SetValue(eLockConfigAttributes.OSGIP_LOCK_CONFIG_TRANS_ID, 1);
            B_EnumArray.SetValue(eLockConfigAttributes.OSGIP_LOCK_CONFIG_DATA, 2);
            return B_EnumArray;
        }
        #endregion

        #region Constructors
        public eDHSP_LockConfig(eMessageClass eMessageID): base(eMessageID)
        {
            Init();
        }
        #endregion Constructors

        #region DHSP Implementation
        /// <summary>
        /// Base initialisation comes first; the one-byte zero blob replaces any previous data,
        /// while m_BlobCRC32 is not touched here.
        /// </summary>
        protected override void Init()
        {
            base.Init();
            m_LockCfgData = new byte[1];
            m_LockCfgData[0] = 0;
        }
        /// <summary>
        /// A null argument is ignored, keeping the previous blob and CRC. Otherwise the bytes are
        /// copied, so later changes to the caller's array neither alter the stored blob nor make
        /// the CRC stale; the CRC32 is computed over the copy with a starting value of 0.
        /// </summary>
        public void SetLockConfig(byte[] LockCfgData)
        {
            if (LockCfgData != null)
            {
                m_LockCfgData = new byte[LockCfgData.Length];
                LockCfgData.CopyTo(m_LockCfgData, 0);
                m_BlobCRC32 = CRCFirmware32.computeCRC32(0, ref m_LockCfgData);
            }
        }
        protected override int GetMessageItemCT()
        {
            return 1;
        }
        #endregion DHSP Implementation

        #region Overrides
        /// <summary>
        /// The transport transaction ID is checked before the switch and, when it matches, the
        /// switch is skipped. Unknown IDs still return true; a failed cast or decode is logged and
        /// returns false.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool B_ret = true;

            try
            {

                if ((ushort)eTransportAttributes.hdi_TransactionID == ID)
                {
                    byte[] BA_Data = (byte[])oData;
                    object val = this.TransactionID;
                    // The current value, boxed in val, gives DeSerialize the uint type and its
                    // four-byte size, and the decoded result is read back from val.
                    DeSerialize(ref BA_Data, Marshal.SizeOf(TransactionID), this.TransactionID.GetType(), ref val);
                    this.TransactionID = Convert.ToUInt32(val);
                    B_ret = true;
                }
                else
                {

                    switch (ID)
                    {
                        case (ushort)eLockConfigAttributes.OSGIP_LOCK_CONFIG_BLOB_CRC32:
                            {
                                byte[] BA_Data = (byte[])oData;
                                object val = this.m_BlobCRC32;
                                DeSerialize(ref BA_Data, Marshal.SizeOf(m_BlobCRC32), this.m_BlobCRC32.GetType(), ref val);
                                this.m_BlobCRC32 = Convert.ToUInt32(val);
                                B_ret = true;
                            }
                            break;
                        case (ushort)eLockConfigAttributes.OSGIP_LOCK_CONFIG_TRANS_ID:
                            {
                                byte[] BA_Data = (byte[])oData;
                                object val = this.TransactionID;
                                DeSerialize(ref BA_Data, Marshal.SizeOf(TransactionID), this.TransactionID.GetType(), ref val);
                                this.TransactionID = Convert.ToUInt32(val);
                                B_ret = true;
                            }
                            break;
                        // The incoming blob is copied but its CRC32 is not computed here, so
                        // m_BlobCRC32 keeps whatever was set by SetLockConfig or received for the
                        // CRC attribute.
                        case (ushort)eLockConfigAttributes.OSGIP_LOCK_CONFIG_DATA:
                            byte[] BA_DataCFG = (byte[])oData;
                            m_LockCfgData = new byte[BA_DataCFG.Length];
                            BA_DataCFG.CopyTo(m_LockCfgData, 0);
                            B_ret = true;
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                B_ret = false;
                m_EventLog.LogError("eDHSP_LockConfig:MapFromAttributs failed: ", ex);
            }
            return B_ret;
        }
        /// <summary>
        /// Casting an undefined ID to the enum does not throw, so unknown IDs reach default and
        /// return false.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool B_ret = false;
            try
            {
                switch ((eLockConfigAttributes)ID)
                {
                    case eLockConfigAttributes.OSGIP_LOCK_CONFIG_BLOB_CRC32:
                        oData = m_BlobCRC32;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        B_ret = true;
                        break;
                    case eLockConfigAttributes.OSGIP_LOCK_CONFIG_TRANS_ID:
                        oData = this.TransactionID;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        B_ret = true;
                        break;
                    case eLockConfigAttributes.OSGIP_LOCK_CONFIG_DATA:
                        // The stored array itself is handed out, not a copy.
                        oData = m_LockCfgData;
                        AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
                        B_ret = true;
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                B_ret = false;
                m_EventLog.LogError("eDHSP_LockConfig:MapToAttributs failed: ", ex);
            }
            return B_ret;

        }
        #endregion Overrides
    }
}
