/*
 * Carries a lock update progress value of one byte, which the property's summary says is the total
 * across all locks. MapFromAttributs reads the transaction ID and the percent-done attribute, and
 * MapToAttributs writes only the percent-done attribute, typed as an unsigned 8-bit value.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class eDHSP_LockUpdateProgress : eDHSP
    {
        /// <summary>
        /// ClassAttributeEnumType returns both values, OSGIP_LOCK_UPDATE_NONE (0) first.
        /// </summary>
        public enum eLockUpdateProgressAttributes
        {
            OSGIP_LOCK_UPDATE_PERCENT_DONE = 0x2600,
            OSGIP_LOCK_UPDATE_NONE = 0x00
        };
        protected override System.Array ClassAttributeEnumType()
        {
            eLockUpdateProgressAttributes enumType = eLockUpdateProgressAttributes.OSGIP_LOCK_UPDATE_NONE;
            return Enum.GetValues(enumType.GetType());
        }

        #region members
        /// <summary>
        /// Defaults to 0 until a progress attribute is decoded or the property is set.
        /// </summary>
        private byte m_UpdateProgress;

        /// <summary>
        /// This is the cumulative total across all locks.  Each lock must be uploaded BEFORE moving to the next
        /// </summary>
        public byte UpdateProgress
        {
            get { return m_UpdateProgress; }
            set { m_UpdateProgress = value; }
        }
        #endregion
        #region functions
        public eDHSP_LockUpdateProgress(eMessageClass eMsgClass) : base (eMsgClass)
        {
            Init();
        }
        protected override void Init()
        {
            base.Init();
        }
        /// <summary>
        /// Always one item, the single progress value.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }
        /// <summary>
        /// IDs other than the transaction ID and percent done are ignored, and the method still
        /// returns true.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool retResult = true; 
            try
            {
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    /* transaction ID  */
                    byte[] pData = (byte[])oData;

                    object oTemp;
                    oTemp = TransactionID;

                    DeSerialize(ref pData,
                                Marshal.SizeOf(TransactionID),
                                TransactionID.GetType(),
                                ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

                    retResult = true;
                }
                else if (ID == (UInt16)eLockUpdateProgressAttributes.OSGIP_LOCK_UPDATE_PERCENT_DONE)
                {
                    byte[] pData = (byte[])oData;

                    object oTemp = UpdateProgress;

                    // One byte is read, matching the byte-sized field; the boxed result is then
                    // converted back to a byte.
                    DeSerialize(ref pData,
                                0x01,
                                UpdateProgress.GetType(),
                                ref oTemp);

                    UpdateProgress = Convert.ToByte(oTemp);
                }
            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_LockUpdateProgress:MapFromAttributs failed: ", e);
            }

            return retResult;
        }

        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                // Only the percent-done ID produces data; every other ID, OSGIP_LOCK_UPDATE_NONE
                // included, returns false and leaves oData and AType unchanged.
                switch ((eLockUpdateProgressAttributes)ID)
                {
                    default:
                        {
                            retResult = false;
                        } break;
                    case eLockUpdateProgressAttributes.OSGIP_LOCK_UPDATE_PERCENT_DONE:
                        {
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            oData = UpdateProgress;
                        } break;
                }
            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_LockUpdateProgress:MapToAttributs failed: ", e);
            }

            return retResult;
        }

        #endregion
    }
}
