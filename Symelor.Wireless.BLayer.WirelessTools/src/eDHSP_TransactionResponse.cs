/*
 * Reads and writes the status of a transaction, a single byte mapped onto eTransactionStatus,
 * together with the transaction ID. MapFromAttributs reads the transaction ID and the status
 * attribute. MapToAttributs writes only the status, as an 8-bit bitmap, and reports false for any
 * other ID.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class eDHSP_TransactionResponse : eDHSP
    {
        #region Members

        /// <summary>
        /// ClassAttributeEnumType returns all three values, sorted by value: 0x2000, 0x2800, then
        /// 0xF000.
        /// </summary>
        public enum eTransactionResponse
        {
            OSGIP_TRANSID = 0xF000, /* Unsigned 32 bit.  End PC Linux need bit 0x8000 for ack bit */
            OSGIP_TRANSSTATUS = 0x2800, /* Unsigned 8 bit. */
            OSGIP_TRANSNONE = 0x2000,
        };

        public enum eTransactionStatus
        {
            COMPLETED_OK = 0x00,
            EXPIRED = 0x01,				        /* Possibly no PC software will take this. */
            NO_END_DEVICE = 0x02,		        /* Node is not in the network. */
            TX_FAILURE = 0x03,			        /* Possibly not implemented. */
            BUSY = 0x04,				        /* Try again.  Check MISC STATUS*/
            INVALID_REQUEST = 0x05,		        /* Possibly protocol mis-match. */
            LOW_BATT = 0X06,			        /* low battery */
            UNDEFINED = 0x99
        };

        /// <summary>
        /// Starts as UNDEFINED, so a response that carries no status attribute still shows a
        /// recognisable value.
        /// </summary>
        private eTransactionStatus m_eTransactionStatus = eTransactionStatus.UNDEFINED;

        public eTransactionStatus TransactionStatus
        {
            get { return m_eTransactionStatus; }
            set { m_eTransactionStatus = value; }
        }

        #endregion Members


        public eDHSP_TransactionResponse( eMessageClass eMessageID ) : base(eMessageID)
        {
            this.Init();
        }

        protected override void Init()
        {
            base.Init();
        }

        protected override System.Array ClassAttributeEnumType()
        {
            eTransactionResponse tempEnum = eTransactionResponse.OSGIP_TRANSNONE;
            return Enum.GetValues(tempEnum.GetType());
        }

        protected override int GetMessageItemCT()
        {
            return 1; // if guys with more messages we may want to overridet
        }

        protected override bool MapFromAttributs(UInt16 ID, Object oData, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                // The transaction ID is compared against the base message's ID; OSGIP_TRANSID in
                // this enum is not used for that check.
                if ((UInt16) eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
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
                else if (ID == (UInt16)eTransactionResponse.OSGIP_TRANSSTATUS)
                {
                    /* transaction status  */
                    byte[] pData = (byte[])oData;

                    // The byte is decoded through a temporary variable because the property has an
                    // enum type, and a boxed byte is needed for DeSerialize.
                    byte tempbyte = 0;
                    object oTemp;
                    oTemp = tempbyte;

                    DeSerialize(ref pData,
                                1,
                                tempbyte.GetType(),
                                ref oTemp);
                    tempbyte = Convert.ToByte(oTemp);

                    // The cast keeps any byte value, so a code missing from the enum, such as
                    // 0x07, is stored as the raw number and not rejected.
                    TransactionStatus = (eTransactionStatus)tempbyte;
                }
            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_TransactionResponse:MapFromAttributs failed: ", e);
            }

            return retResult;
        }

        /// <param name="ID">attribute ID</param>
        /// <param name="oData">data</param>
        /// <param name="AType">attribute type</param>
        protected override bool MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                // Only the status is encoded; the transaction ID and any other ID return false
                // with oData and AType unchanged.
                if (ID == (UInt16)eTransactionResponse.OSGIP_TRANSSTATUS)
                {
                    AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                    // Sent as its underlying byte value. Example: BUSY goes out as 0x04.
                    oData = (byte)TransactionStatus;
                }
                else
                {
                    retResult = false;
                }

            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_TransactionResponse:MapToAttributs failed: ", e);
            }

            return retResult;
        }


    }
}
