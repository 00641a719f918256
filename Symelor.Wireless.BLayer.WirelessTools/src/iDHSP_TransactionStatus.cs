/*
 * Carries the outcome of a transaction: a one-byte status code, a 32-bit error code and an error
 * text. MapFromAttributs decodes each incoming attribute buffer into its field. MapToAttributs
 * returns each field together with the attribute type it is sent as, one attribute ID per call.
 * The base class iDHSP supplies DeSerialize, TransactionID and the event log. Each message holds
 * one item, and an exception in either direction is logged and turned into a false result.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Description of the iDH SP Message iDHSP_TransactionStatus
    /// </summary>
    [Serializable()]
    public class iDHSP_TransactionStatus : iDHSP
    {
        #region Attributes

        /// <summary>
        /// ERROR_STRING has no explicit value, so it takes the next one, 0x0902.
        /// </summary>
        public enum iDHSP_TransactionStatusAttributes
        {
            OSGIP_TRANSACTION_STATUS_TRANS_STATUS = 0x0900,
            OSGIP_TRANSACTION_STATUS_ERROR_CODE	= 0x0901,
            OSGIP_TRANSACTION_STATUS_ERROR_STRING            
        }

        /// <summary>
        /// Status codes 0x00 to 0x09; a received byte outside this range still casts to the enum
        /// without error.
        /// </summary>
        public enum eTransactionStatus 
        {
            Success			= 0x00, 
            Timeout         = 0x01,
            Failed 			= 0x02,
            FailedInvalidRequest = 0x03,
            Cancelled       = 0x04,
            FailedInvalidCardType = 0x05,
            FailedInvalidCardClassicSecurity = 0x06,
            FailedInvalidCardHighSecurity = 0x07,
            FailedWrite  = 0x8,
            FailedRead = 0x9
        }

        #endregion

        #region Fields

        eTransactionStatus m_TransStatus;
        uint m_ErrorCode;
        /// <summary>
        /// Null until it is set or mapped in.
        /// </summary>
        string m_ErrorString;

        
        #endregion


        #region Properties

        public eTransactionStatus TransStatus
        {
            get { return m_TransStatus; }
            set { m_TransStatus = value; }
        }

        public uint ErrorCode
        {
            get { return m_ErrorCode; }
            set { m_ErrorCode = value; }
        }

        public string ErrorString
        {
            get { return m_ErrorString; }
            set { m_ErrorString = value; }
        }
        
        #endregion

        #region Construction

        public iDHSP_TransactionStatus(eEncoderMessageClass eMessageID) : 
            base(eMessageID)
		{
			Init();
        }

        #endregion

        #region Methods

        /// <summary>
        /// Returns all three attribute IDs; the default instance only supplies the type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
		{
            iDHSP_TransactionStatusAttributes sAttrib = new iDHSP_TransactionStatusAttributes();
			return Enum.GetValues(sAttrib.GetType());		
		}
		
		protected override void Init()
		{
			base.Init();
		}

        /// <summary>
        /// One item per message, so the mapping methods never consult iIndex.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return (1);
        }

        /// <summary>
        /// oData must be the raw byte[] for the attribute; another type makes the cast throw, which
        /// is logged and returned as false. IDs that match no case return false without logging.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
		{
			bool result = false;
		
			try
			{		
			
                // The shared message attribute carries the transaction ID, read as many bytes as
                // Marshal.SizeOf gives for the TransactionID value's type.
                if (OSGIP_MESSAGE_ATTRIBUTE_ID == ID)
                {
                    byte[] oMessageTypeStream = (byte[])oData;
                    object oTemp = this.TransactionID;

                    DeSerialize(ref oMessageTypeStream, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTemp);
                    this.TransactionID = Convert.ToUInt32(oTemp);
                    result = true;

                }
                else
                {
                    switch ((iDHSP_TransactionStatusAttributes)ID)
                    {
                        case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_TRANS_STATUS:
                            byte btTransStatus = (byte)0;
                            byte[] oBuf = (byte[])oData;
                            object oTempTransactionStatus = (object)btTransStatus;
                            // Decodes one byte, e.g. 0x05 becomes FailedInvalidCardType.
                            DeSerialize(ref oBuf, Marshal.SizeOf(btTransStatus), btTransStatus.GetType(), ref oTempTransactionStatus);
                            m_TransStatus = (eTransactionStatus)Convert.ToInt16(oTempTransactionStatus);
                            result = true;
                            break;

                        case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_ERROR_CODE:
                            byte[] btErrorCode = (byte[])oData;
                            object oTemp = this.ErrorCode;

                            // Decodes four bytes, the size of a uint, into the error code.
                            DeSerialize(ref btErrorCode, Marshal.SizeOf(m_ErrorCode), m_ErrorCode.GetType(), ref oTemp);
                            m_ErrorCode = Convert.ToUInt32(oTemp);
                            result = true;
                     
                            break;

                        case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_ERROR_STRING:
                            byte[] btErrStr = (byte[])oData;
                            // The whole buffer is decoded as UTF-8 text as it stands; nothing is
                            // trimmed here.
                            m_ErrorString = Encoding.UTF8.GetString(btErrStr);
                            result = true;
                     
                            break;

                        default:
                            break;
                    }

                }

			}
			catch (Exception ex)
			{
				result = false;
                m_EventLog.LogError("iDHSP_TransactionStatus:MapFromAttributs failed: ",ex);
			}

			return result;

		}		
		        
		protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
		{
            bool result = false;
		
			try
			{		
			          
                
			        switch ((iDHSP_TransactionStatusAttributes)ID)
		            {
			            case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_TRANS_STATUS:
                            AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                            // The status goes out as an 8-bit enum byte with its numeric value,
                            // e.g. Cancelled as 4.
                            byte AType0 = (byte)Convert.ToInt16(this.m_TransStatus);
                            oData = AType0;
                            result = true;
                            break;

                        case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_ERROR_CODE:
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            // Sent as a 32-bit unsigned value.
                            oData = this.ErrorCode;
                            result = true;
                     
                            break;

                        case iDHSP_TransactionStatusAttributes.OSGIP_TRANSACTION_STATUS_ERROR_STRING:
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                            // Encoded as UTF-8 bytes. A null ErrorString makes GetBytes throw, so
                            // the method logs the exception and returns false.
                            oData = System.Text.Encoding.UTF8.GetBytes(this.ErrorString);
                            result = true;
                     
                            break;
                        
                        default:
                            result = false;
                            break;
                }

			}
			catch (Exception ex)
			{
				result = false;
                m_EventLog.LogError("iDHSP_TransactionStatus:MapToAttributs failed: ",ex);
			}

			return result;			        
		}

        #endregion

    }
}
