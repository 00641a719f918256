/*
 * Carries the delivery outcome of a message (status code, gateway MAC and transaction ID) and
 * converts it to and from attribute IDs for the eDHSP base message. MapFromAttributs writes each
 * attribute into the properties or the inherited TransactionID, and MapToAttributs reads them back
 * with a wire type. GetMessageItemCT reports one item, and neither direction looks at iIndex.
 */
using Symelor.Framework.Toolbox;
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /* MessageDeliveryStatus subclass of eDHSP's structures.*/

    [Serializable]
    public class eDHSP_MessageDeliveryStatus : eDHSP
    {
        #region enums

        public enum eMessageDeliveryStatus
        {
            ESGIP_GWYMAC = 0x2801,
            ESGIP_MSGDELIVSTATUS = 0x2802,
            ESGIP_MSGTRANSID = 0x2803,
            ESGIP_GWYCONNNONE = 0x2000
        }
        /// <summary>
        /// Status codes 0, 1, 2 and 4 as carried in a single byte; UNDEFINED is the starting value
        /// until a status attribute is parsed.
        /// </summary>
        public enum eDeliveryStatus
        {
            [StringValue("Delivered to hub")]
            DELIVEREDTOHUB  = 0x00,
            [StringValue("Message Offline")]
            HUB_OFFLINE     = 0x01,
            [StringValue("Hub Expired")]
            MSG_EXPIRED     = 0x02,
            [StringValue("MSGACK Failed")]
            MSG_ACKFAILED   = 0x04,
            [StringValue("Undefined")]
            UNDEFINED = 99
        }

        #endregion

        #region Members

        private eDeliveryStatus m_eDeliveryStatus = eDeliveryStatus.UNDEFINED;
        private byte[] m_GWYMAC = new byte[6];
        #endregion

        #region Properties

        public eDeliveryStatus DeliveryStatus
        {
            get { return m_eDeliveryStatus; }
            set { m_eDeliveryStatus = value; }
        }

        public byte[] GWYMAC
        {
            get { return m_GWYMAC; }
            set { m_GWYMAC = value; }
        }

        #endregion

        #region Constructors

        public eDHSP_MessageDeliveryStatus(eMessageClass eMessageID)
            : base(eMessageID)
        {
            this.Init();
            return;
        }

        protected override void Init()
        {
            base.Init();
        }

        #endregion

        #region private Member Functions

        /// <summary>
        /// Returns all four eMessageDeliveryStatus values, ESGIP_GWYCONNNONE included.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eMessageDeliveryStatus eEnum = eMessageDeliveryStatus.ESGIP_GWYCONNNONE;
            return Enum.GetValues(eEnum.GetType());
        }

        protected override Int32 GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bSt = true;
            try
            {
                eMessageDeliveryStatus eAttri = (eMessageDeliveryStatus)ID;

                switch (eAttri)
                {
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:

                        byte[] byteArray = new byte[0];
                        byteArray = (byte[])oData;

                        byte newVal = new byte();
                        object dummy = newVal;
                        // Reads one byte and casts it without a range check: 0x02 gives
                        // MSG_EXPIRED, while 0x03 gives (eDeliveryStatus)3, which matches no named
                        // member.
                        DeSerialize(ref byteArray, 0x01, newVal.GetType(),
                            ref dummy);
                        newVal = Convert.ToByte(dummy);
                        DeliveryStatus = (eDeliveryStatus)newVal;
                        break;
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        GWYMAC = new byte[6];
                        // Stores a reference to the caller's array, whatever its length.
                        GWYMAC = (byte[])oData;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        byte[] arr1 = (byte[])oData;
                        object aTrnsID = TransactionID;
                        // The byte count is Marshal.SizeOf of the boxed current TransactionID, so
                        // it follows that property's type; the result replaces the inherited
                        // TransactionID.
                        DeSerialize(ref arr1, Marshal.SizeOf(TransactionID),
                            TransactionID.GetType(), ref aTrnsID);
                        TransactionID = Convert.ToUInt32(aTrnsID);
                        break;
                    default:
                        // Unknown IDs are ignored and still report true here, whereas
                        // MapToAttributs answers false for them.
                        break;
                }
            }

            catch (Exception ex)
            {
                // A payload that is not a byte array ends here with false; by that point GWYMAC
                // may already be a fresh six-byte array.
                bSt = false;
                m_EventLog.LogError("eDHSP_GatewayConnectionStatus:MapFromAttributs failed: ", ex);
            }
            return bSt;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData,
            ref eAttributeTypes AType, ushort iIndex)
        {
            bool bSt = true;
            try
            {
                eMessageDeliveryStatus eAtt = (eMessageDeliveryStatus)ID;

                switch (eAtt)
                {
                    case eMessageDeliveryStatus.ESGIP_GWYMAC:
                        // Returns the field's own array, so a caller that modifies oData changes
                        // this message's MAC.
                        oData = m_GWYMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGDELIVSTATUS:
                        AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                        // Sent as an 8-bit bitmap of the numeric code, so UNDEFINED goes out as
                        // 99.
                        oData = (byte)DeliveryStatus;

                        break;
                    case eMessageDeliveryStatus.ESGIP_MSGTRANSID:
                        // The transaction ID goes out as an unsigned 32-bit attribute, boxed from
                        // the inherited property.
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = this.TransactionID;
                        break;
                    default:
                        bSt = false;
                        break;
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                m_EventLog.LogError("eDHSP_MessageDeliveryStatus:MapToAttributs failed: ", ex);
            }
            return bSt;
        }

        #endregion 
    }
}
