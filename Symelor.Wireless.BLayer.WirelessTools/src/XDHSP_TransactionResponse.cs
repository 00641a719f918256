using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_TransactionResponse : XDHSP
    {
        public enum eTransactionResponse : int
        {
            /// <summary>
            /// This is the same 0xF000 ID that the other message classes decode as the transaction
            /// ID.
            /// </summary>
            ESGIP_TRANSID = 0xF000,
            ESGIP_TRANSSTATUS = 0x2800,
            /// <summary>
            /// Used only to get the enum type. Enum.GetValues also returns ESGIP_TRANSID and
            /// ESGIP_TRANSSTATUS.
            /// </summary>
            ESGIP_TRANSNONE = 0x2000,
        }

        public enum eTransactionStatus : int
        {
            COMPLETED_OK = 0x00,
            EXPIRED = 0x01,
            NO_END_DEVICE = 0x02,
            TX_FAILURE = 0x03,
            BUSY = 0x04,
            CMD_REJECTED = 0x05,
            LOW_BATT = 0x06,
            /// <summary>
            /// The default until a status byte is decoded. If it is never replaced, it is sent as
            /// 99.
            /// </summary>
            UNDEFINED = 99
        }

        public eTransactionStatus TransactionStatus
        {
            get { return this.m_eTransactionStatus; }
            set { this.m_eTransactionStatus = value; }
        }

        private eTransactionStatus m_eTransactionStatus = eTransactionStatus.UNDEFINED;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="eMessageID"> Message ID for this API </param>
        public XDHSP_TransactionResponse(eMessageClass eMessageID)
            : base(eMessageID)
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

        protected override Array ClassAttributeEnumType()
        {
            eTransactionResponse.ESGIP_TRANSNONE.GetType();
            return Enum.GetValues(((Object)eTransactionResponse.ESGIP_TRANSNONE).GetType());
        }

        /// <summary>
        /// Get number of message items in this class
        /// </summary>
        protected override int GetMessageItemCT()
        {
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
                if (ID == (UInt16)eTransactionResponse.ESGIP_TRANSID)
                {
                    Byte[] Data = (byte[])oData;
                    object oTmp = this.TransactionID;
                    DeSerialize(ref Data, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTmp);
                    this.TransactionID = Convert.ToUInt32(oTmp);
                    bRet = true;
                }
                else if (ID == (UInt16)eTransactionResponse.ESGIP_TRANSSTATUS)
                {
                    Byte[] Data = (byte[])oData;
                    Byte oTmp1 = 0;
                    object oTmp = oTmp1;
                    DeSerialize(ref Data, 1, oTmp1.GetType(), ref oTmp);
                    oTmp1 = Convert.ToByte(oTmp);
                    // The cast does not check the value. A byte such as 7 gives an unnamed
                    // eTransactionStatus rather than an exception.
                    this.TransactionStatus = (eTransactionStatus)oTmp1;
                }
               
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_TransactionResponse:MapFromAttributs failed: ", E);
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
                if (ID == (UInt16)eTransactionResponse.ESGIP_TRANSSTATUS)
                {
                    // Sent as an 8-bit bitmap, and the byte cast keeps only the low byte of the
                    // enum value.
                    AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                    oData = (byte)this.TransactionStatus;
                }
                else
                {
                    // Only the status is emitted. The transaction ID at 0xF000 returns false here.
                    bRet = false;
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_TransactionResponse:MapToAttributs failed: ", E);
            }

            return bRet;
        }
    }
}
