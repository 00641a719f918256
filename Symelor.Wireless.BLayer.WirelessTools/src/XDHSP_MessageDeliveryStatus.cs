/*
 * Converts a message delivery report between attribute form and typed fields. MapFromAttributs
 * reads the delivery status byte, the gateway MAC and the transaction ID, one attribute ID per
 * call. MapToAttributs returns each of those values with its ZCL attribute type.
 * ClassAttributeEnumType gives the base class the full set of eMessageDeliveryStatus values, and
 * GetMessageItemCT reports one item. Both mapping methods catch any exception, log it and return
 * false instead of throwing.
 */
using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
using System.Xml.Serialization;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Holds one delivery report: a status code, a gateway MAC and the inherited TransactionID.
    /// </summary>
    [Serializable]
    public class XDHSP_MessageDeliveryStatus : XDHSP
    {

      
        /// <summary>
        /// Attribute IDs for the mapping methods. ESGIP_GWYCONNNONE has no case in either one, so
        /// reading it changes nothing and writing it returns false.
        /// </summary>
        public enum eMessageDeliveryStatus
        {
            ESGIP_GWYMAC = 0x2801,
            ESGIP_MSGDELIVSTATUS = 0x2802,
            ESGIP_MSGTRANSID = 0x2803,
            ESGIP_GWYCONNNONE = 0x2000
        };

        /// <summary>
        /// Status codes carried as a single byte. The numbering skips 3 and jumps to 99 for
        /// UNDEFINED.
        /// </summary>
        public enum eDeliveryStatus
        {
            /// <summary> Hub received the message</summary>
            [Symelor.Framework.Toolbox.StringValue("Delivered to hub")]
            DELIVEREDTOHUB = 0,
           
              
            /// <summary> Hub is not connected to the Gateway or last heard time of the controller is more then Gateway no contact time (configured in Gateway setting). </summary>
            [Symelor.Framework.Toolbox.StringValue("Message Offline")]
            HUB_OFFLINE = 1,

             /// <summary> Message has expired.</summary>
            [Symelor.Framework.Toolbox.StringValue("Hub Expired")]
            MSG_EXPIRED = 2,
   
            /// <summary> MACK on the ZigBee messages has failed. This indicates that Hub may not have received the message. </summary>
            [Symelor.Framework.Toolbox.StringValue("MSGACK Failed")]
            MSG_ACKFAILED = 4,
           
            /// <summary> Undefined.This event is triggered when the message is deleted.Wireless Enterprise simply shows the message as delete. </summary>
            [Symelor.Framework.Toolbox.StringValue("Undefined")]
            UNDEFINED = 99
        }

        /// <summary>
        /// Stays UNDEFINED until an ESGIP_MSGDELIVSTATUS attribute is read or the property is set.
        /// </summary>
        private eDeliveryStatus m_eDeliveryStatus = eDeliveryStatus.UNDEFINED;
        /// <summary>
        /// Starts as six zero bytes. Reading ESGIP_GWYMAC replaces the whole array with whatever
        /// the attribute held, at any length.
        /// </summary>
        private byte[] m_GWYMAC = new byte[6];

        public XDHSP_MessageDeliveryStatus(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }
        protected override void Init()
        {
            // Init the parent class
            base.Init();
        }
        protected override Array ClassAttributeEnumType()
        {
            // Only the enum type matters here; the member chosen is just a way to reach it.
            eMessageDeliveryStatus e = eMessageDeliveryStatus.ESGIP_GWYCONNNONE;
            return Enum.GetValues(e.GetType());
        }
        protected override int GetMessageItemCT()
        {
            return 1;
        }
        /// <summary>
        /// Returns true for unknown IDs, which are ignored. Returns false only when a cast or
        /// decode throws, after logging it.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bResult = true;
            try
            {
                eMessageDeliveryStatus e = (eMessageDeliveryStatus)ID;
                switch (e)
                {
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:
                        byte[] dat1 = (byte[])oData;
                        byte deliveryStatus = new byte();
                        object datout1 = deliveryStatus;
                        // DeSerialize is asked for a one-byte value of type byte, and its boxed
                        // output is converted back below.
                        DeSerialize(ref dat1, 1, deliveryStatus.GetType(), ref datout1);
                        deliveryStatus = Convert.ToByte(datout1);

                        // The cast does no range check, so a byte such as 3 is stored as an
                        // unnamed eDeliveryStatus rather than rejected.
                        DeliveryStatus  = (eDeliveryStatus)deliveryStatus;
                        break;
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        GWYMAC = new byte[6];
                        // The attribute's own array is assigned, so its length becomes the MAC
                        // length.
                        GWYMAC = (byte[])oData;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        byte[] dat2 = (byte[])oData;
                        object dato2 = TransactionID;
                        // Marshal.SizeOf of the UInt32 transaction ID is 4, the byte count
                        // requested.
                        DeSerialize(ref dat2, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref dato2);
                        TransactionID = Convert.ToUInt32(dato2);
                        break;
                    default:
                        break;
                }
            }
            catch (System.Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("eDHSP_GatewayConnectionStatus:MapFromAttributs failed: ", ex);
            }
            return bResult;
        }
        /// <summary>
        /// Reverse of MapFromAttributs: gives back each value with its ZCL attribute type. Unknown
        /// IDs return false here, where reading them returns true.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bResult = true;
            try
            {
                eMessageDeliveryStatus e = (eMessageDeliveryStatus)ID;
                switch (e)
                {
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        // The stored array reference is handed out, so changes made through oData
                        // reach this object.
                        oData = m_GWYMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:
                        AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                        // The enum is narrowed to a byte to fit the 8-bit bitmap type; UNDEFINED
                        // goes out as 99.
                        oData = (byte)DeliveryStatus;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = TransactionID;
                        break;
                    default:
                        bResult = false;
                        break;
                }
            }
            catch (System.Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("eDHSP_MessageDeliveryStatus:MapToAttributs failed: ", ex);
            }
            return bResult;
        }
        public XDHSP_MessageDeliveryStatus.eDeliveryStatus DeliveryStatus
        {
            get
            {
                return m_eDeliveryStatus;
            }
            set
            {
                m_eDeliveryStatus = value;
            }
        }
        public byte[] GWYMAC
        {
            get { return m_GWYMAC; }
            set { m_GWYMAC = value; }
        }
    }
}
