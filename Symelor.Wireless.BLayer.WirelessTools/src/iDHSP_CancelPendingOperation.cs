using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
   /// <summary>
	/// Description of iDHSP_CancelPendingOperation.
    /// The OSGIP_CANCEL_PENDING_OPERATION is used to 
    /// cancel a pending operation. The only operation that can be pending for cancellation is
    /// OSGCLUSTER_CLID_KEYCARD_CREATE_COMMISSIONING. The bit mask used to cancel the
    /// commissioning is 0x201F0004, otherwise the command will just get ignored.
    /// ESGIP_CANCEL_PENDING_OPERATION   = 0x1100, // Cancel pending operation if any - only implemented for create commissioning card
	/// </summary>
    [Serializable]
    public class iDHSP_CancelPendingOperation : iDHSP
    {
        #region Enumerations
        /// <summary>
        /// One attribute only. Any ID other than 0xF000 is decoded as the cancel mask, whether or
        /// not it equals 0x1100.
        /// </summary>
        public enum iDHSP__CancelPendingOperationAttributes
        {
            OSGIP_CANCEL_PENDING_OPERATION = 0x1100 // Cancel pending operation if any - only implemented for create commissioning card
        }

        #endregion Enumerations

        #region Member(s)
        /// <summary>
        /// The gateway cancels only when it receives exactly this mask; any other value is ignored
        /// on its side.
        /// </summary>
        private const uint m_ConstCancelPendigOps = 0x201f0004;
        /// <summary>
        /// Holds the mask decoded from an incoming message. Outgoing messages never use it.
        /// </summary>
        private uint m_CancelPendigOps = 0;
        #endregion Member(s)

        #region Accessor Method(s)
        /// <summary>
        /// Cancel pending operations bit mask
        /// </summary>
        public uint CancelPendigOps
        {
            get { return m_CancelPendigOps; }
            set { m_CancelPendigOps = value; }
        }

        public uint ConstCancelPendigOps
        {
            get { return m_ConstCancelPendigOps; }
        }
        #endregion Accessor Method(s)

        #region Constructor(s)
        /// <summary>
        /// constructor
        /// </summary>
        public iDHSP_CancelPendingOperation(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }
        #endregion Constructor(s)

        #region Method(s)
        protected override Array ClassAttributeEnumType()
        {
            iDHSP__CancelPendingOperationAttributes zTest = iDHSP__CancelPendingOperationAttributes.OSGIP_CANCEL_PENDING_OPERATION;
            return Enum.GetValues(zTest.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// Null data returns false without logging.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bRVal = false;
            try
            {
                if (!Object.Equals(oData, null))
                {
                    if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                    {
                        byte[] tcom = (byte[])oData;
                        object ocom = TransactionID;
                        DeSerialize(ref tcom, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref ocom);
                        TransactionID = Convert.ToUInt32(ocom);
                        bRVal = true;
                    }
                    else
                    {
                        byte[] bits = (byte[])oData;
                        object ocom = m_CancelPendigOps;
                        DeSerialize(ref bits, System.Runtime.InteropServices.Marshal.SizeOf(m_CancelPendigOps), m_CancelPendigOps.GetType(), ref ocom);
                        m_CancelPendigOps = Convert.ToUInt32(ocom);
                        bRVal = true;
                    }
                }
            }
            catch (Exception e)
            {
                bRVal = false;
                m_EventLog.LogError("iDHSP_CancelPendingOperation:MapFromAttributs failed: ", e);
            }
            return bRVal;
        }

        /// <summary>
        /// Ignores ID and always sends the constant mask, so CancelPendigOps has no effect on what
        /// is sent.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bRVal = false;
            try
            {
                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                oData = m_ConstCancelPendigOps;
                bRVal = true;
            } // try
            catch (Exception e)
            {
                bRVal = false;
                m_EventLog.LogError("iDHSP_CancelPendingOperation:MapToAttributs failed: ", e);
            }// catch
            return bRVal;
        }
        #endregion Method(s)
    } // iDHSP_CancelPendingOperation
} // namespace
