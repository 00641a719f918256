using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    ///<summary>
    ///Alerts AppControl of the progress of the Firmware Update
    ///</summary>
    [Serializable]
    public class XDHSP_LockUpdateProgress : XDHSP
    {
        /// <summary>
        /// A Byte, so the range is 0–255. Nothing here limits it to a percentage range.
        /// </summary>
        private Byte m_UpdateProgress;

        public enum eLockUpdateProgressAttributes : int
        {
            ESGIP_LOCK_UPDATE_PERCENT_DONE = 0x2600,
            /// <summary>
            /// Used only to get the enum type. Enum.GetValues returns both members.
            /// </summary>
            ESGIP_LOCK_UPDATE_NONE = 0X0000,
        }

        protected override Array ClassAttributeEnumType()
        {
            eLockUpdateProgressAttributes.ESGIP_LOCK_UPDATE_NONE.GetType();
            return Enum.GetValues(((Object)eLockUpdateProgressAttributes.ESGIP_LOCK_UPDATE_NONE).GetType());
        }

        /// <summary> get/set 
        /// Percentage completed for the Firmware Update
        /// </summary>
        public Byte UpdateProgress
        {
            get { return this.m_UpdateProgress; }
            set { this.m_UpdateProgress = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="eMsgClass"> Type/class of message </param>
        public XDHSP_LockUpdateProgress(eMessageClass eMsgClass)
            : base(eMsgClass)
        {
            Init();
        }

        /// <summary>
        /// Initialize members.
        /// Overridden from base class. Must be called by constructors .
        /// </summary>
        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Get number of message items in this class
        /// </summary>
        protected override int GetMessageItemCT()
        {
            // Always one item, because this message never carries a list.
            return 1;
        }

        /// <summary>
        /// Function to mape Attribute Data into Class Members.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute Data</param>
        /// <param name="iIndex">Index within Attribute</param>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bRet = true;
            try
            {
                // 0xF000 is the transaction ID attribute, the same ID as
                // eTransactionResponse.ESGIP_TRANSID.
                if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID)
                {
                    Byte[] Data = (byte[])oData;
                    object oTmp = this.TransactionID;
                    DeSerialize(ref Data, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTmp);
                    this.TransactionID = Convert.ToUInt32(oTmp);
                    bRet = true;
                }
                else
                    if (ID == (UInt16)eLockUpdateProgressAttributes.ESGIP_LOCK_UPDATE_PERCENT_DONE)
                    {
                        Byte[] Data = (byte[])oData;
                        object oTmp = this.UpdateProgress;
                        // A length of 1 matches the size of a Byte. Other IDs fall through
                        // untouched and still return true.
                        DeSerialize(ref Data, 1, this.UpdateProgress.GetType(), ref oTmp);
                        this.UpdateProgress = Convert.ToByte(oTmp);
                    }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_LockUpdateProgress:MapFromAttributs failed: ", E);
            }
            return bRet;
        }

        /// <summary>
        /// Function to map Class memebers into Attribute.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute data</param>
        /// <param name="AType">Attribute Type</param>
        /// <param name="iIndex">Index within attribute</param>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRet = true;
            try
            {
                // Find the attribute ID in the list of attributes in this class
                if (ID == (UInt16)eLockUpdateProgressAttributes.ESGIP_LOCK_UPDATE_PERCENT_DONE)
                {
                    // Sent as an unsigned 8-bit attribute, matching the single byte decoded in
                    // MapFromAttributs.
                    AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                    oData = UpdateProgress;
                }
                else
                {
                    // Every other ID returns false, including the 0xF000 transaction ID.
                    bRet = false;
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_LockUpdateProgress:MapToAttributs failed: ", E);
            }

            return bRet;
        }
    }
}
