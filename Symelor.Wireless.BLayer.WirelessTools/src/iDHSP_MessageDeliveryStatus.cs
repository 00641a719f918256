/*
 * Carries the delivery result of a message published to a gateway: a one-byte status, the gateway
 * MAC address and the message's transaction ID, each mapped to or from an attribute with IDs
 * 0x2801 to 0x2803. MapFromAttributs decodes one attribute's bytes into the status, the MAC or the
 * inherited TransactionID. MapToAttributs returns the same values with their attribute types. The
 * IDs repeat those of the connection-status class, so the class that decodes a message decides
 * what 0x2802 means.
 */
using System;
using Symelor.Framework.Toolbox; // use of StringValueAtrribute

namespace Symelor.Wireless.BLayer.WirelessTools
{
	/// <summary>
	/// Description of iDHSP_MessageDeliveryStatus.
    /// ESGIP_MSGDELIVSTATUS             = 0x2802, // Message delivery status , bitmapped by eDeliveryStatus
    /// ESGIP_GWYMAC                     = 0x2801, // MAC address of gateway device
    /// ESGIP_MSGTRANSID                 = 0x2803, // Transaction id of message published to gateway
    /// ESGIP_GWYCONNNONE                = 0x2000, // Undefined
	/// </summary>
    [Serializable]
    public class iDHSP_MessageDeliveryStatus : iDHSP
    {
        #region Enumerations
        /// <summary>
        /// Enum for Message Delivery Status
        /// </summary>
        public enum eDeliveryStatus
        {
            /// <summary>
            /// Status values carried in one byte. The nonzero members 1, 2 and 4 are distinct bits,
            /// and UNDEFINED (0x63) is the starting value.
            /// </summary>
            [StringValue("Delivered to hub")] DELIVEREDTOHUB = 0,
            [StringValue("Message Offline")] HUB_OFFLINE = 1,
            [StringValue("Hub Expired")] MSG_EXPIRED = 0x02,
            [StringValue("MSGACK Failed")] MSG_ACKFAILED = 0x04,
            [StringValue("Undefined")] UNDEFINED = 0x63
        }

        /// <summary>
        /// Attribute IDs for this class. 0x2000 has no case in either switch, so MapToAttributs
        /// rejects it and MapFromAttributs ignores it.
        /// </summary>
        public enum eMessageDeliveryStatus
        {
            ESGIP_GWYMAC                    = 0x2801, // MAC address of gateway device
            ESGIP_MSGDELIVSTATUS            = 0x2802, // Message delivery status , bitmapped by eDeliveryStatus
            ESGIP_MSGTRANSID                = 0x2803, // Transaction id of message published to gateway
            ESGIP_GWYCONNNONE               = 0x2000, // Undefined
        }
	    #endregion Enumerations

        #region Member(s)
        private eDeliveryStatus m_eDeliveryStatus = eDeliveryStatus.UNDEFINED;
        private byte[] m_GWYMAC = new byte[6];
        #endregion Member(s)

        #region Accessor Method(s)
        /// <summary>
        /// Delivery Status
        /// </summary>
        public eDeliveryStatus DeliveryStatus
        {
            get { return m_eDeliveryStatus; }
            set { m_eDeliveryStatus = value; }
        }

        /// <summary>
        /// Gateway MAC address
        /// </summary>
        public byte[] GWYMAC
        {
            get { return m_GWYMAC; }
            set { m_GWYMAC = value; }
        }
        #endregion Accessor Method(s)

        #region Constructor(s)
        /// <summary>
		/// constructor
		/// </summary>
		public iDHSP_MessageDeliveryStatus(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }
        #endregion Constructor(s)
 
        #region Method(s)
        protected override void Init()
        {
            base.Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            eMessageDeliveryStatus eCS = eMessageDeliveryStatus.ESGIP_GWYCONNNONE;
            return Enum.GetValues(eCS.GetType());
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// bRVal starts true and is cleared only by an exception, so an unrecognised ID, including
        /// 0x2000, returns true without storing anything.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bRVal = true;

            try
            {
                eMessageDeliveryStatus eID = (eMessageDeliveryStatus)ID;
                switch (eID)
                {
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:
                        byte[] aCS = (byte[])oData;
                        byte nMDS = 0;
                        object oCS = nMDS;
                        DeSerialize(ref aCS, sizeof(byte), nMDS.GetType(), ref oCS);
                        nMDS = Convert.ToByte(oCS);
                        // The byte is cast to eDeliveryStatus without a check. A combined value
                        // such as 0x06 is kept as it is and matches no single named member.
                        DeliveryStatus = (eDeliveryStatus)nMDS;
                        break;
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        GWYMAC = new byte[6];
                        // GWYMAC refers to the incoming array itself, with whatever length it
                        // arrived.
                        GWYMAC = (byte[])oData;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        byte[] a = (byte[])oData;
                        object o = TransactionID;
                        // Here the transaction ID arrives through the ESGIP_MSGTRANSID attribute.
                        // Marshal.SizeOf sets how many bytes DeSerialize reads for TransactionID's
                        // type.
                        DeSerialize(ref a, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                        TransactionID = Convert.ToUInt32(o);
                        break;
                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                // Cast or decode failures are logged and return false. The status and transaction
                // ID keep their previous values, because they are assigned only after decoding.
                bRVal = false;
                m_EventLog.LogError("eDHSP_GatewayConnectionStatus:MapFromAttributs failed: ", e);
            }

            return bRVal;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            // Reverse mapping for the three named IDs. The default branch, taken for 0x2000 or any
            // other ID, returns false and leaves oData and AType as passed.
            bool bRVal = true;
            try
            {
                eMessageDeliveryStatus eID = (eMessageDeliveryStatus)ID;
                switch (eID)
                {
                    default:
                        {
                            bRVal = false;
                            break;
                        }
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        {
                            // Returns the field's array reference directly, not a copy.
                            oData = m_GWYMAC;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            break;
                        }
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:
                        {
                            AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                            // Sent as its underlying byte under ZCL_BITMAP8; for example,
                            // MSG_ACKFAILED goes as 0x04.
                            oData = (byte)DeliveryStatus;
                            break;
                        }
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        {
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            // The inherited TransactionID is sent as a ZCL_INT32U attribute.
                            oData = TransactionID;
                            break;
                        }
                } // switch
            } // try
            catch (Exception e)
            {
                bRVal = false;
                m_EventLog.LogError("eDHSP_MessageDeliveryStatus:MapToAttributs failed: ", e);
            }// catch
            return bRVal;
        }
        #endregion Method(s)
    } // iDHSP_MessageDeliveryStatus
} // namespace
