/*
 * Holds one gateway's connection state (MAC, online status, IP address and address family) and
 * converts it to and from attribute IDs for the eDHSP base message. MapFromAttributs stores each
 * incoming attribute in a property, and MapToAttributs reads the same properties back with a wire
 * type, so those properties are the only state the two directions share. GetMessageItemCT reports
 * a single item, and neither direction looks at iIndex.
 */
using Symelor.Framework.Toolbox;
using System;
using System.Text;

/* GatewayConnectionStatus subclass of eDHSP's structures.*/

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class eDHSP_GatewayConnectionStatus : eDHSP
    {
        #region enums

        /// <summary>
        /// Attribute IDs for this message. The delivery-status message reuses the same numbers with
        /// other meanings, for example 0x2802 is the delivery status there, so an ID only has
        /// meaning within its class.
        /// </summary>
        public enum eGatewayConnectionStatus
        {
            ESGIP_GWYMAC                 = 0x2801,
            ESGIP_GWYCONNSTATUS          = 0x2802,
            ESGIP_GWYCONNIP              = 0x2803,
            ESGIP_GWYCONNIPFAMILY        = 0x2804,
            ESGIP_GWYCONNNONE = 0x2000
        }
        /// <summary>
        /// Connection states as carried in one status byte; UNDEFINED (99) is the starting value
        /// until a status attribute is parsed.
        /// </summary>
        public enum eConnectionStatus
        {
            [StringValue("Offline")]
            OFFLINE = 0x00,
            [StringValue("Online")]
            ONLINE = 0x01,
            [StringValue("Undefined")]
            UNDEFINED = 99
        }

        #endregion

        #region Members

        private eConnectionStatus m_eConnectionStatus = eConnectionStatus.UNDEFINED;
        private byte[] m_GWYMAC = new byte[6];
        private string m_GWYIPAddress = "";
        private string m_GWYIPAddressFamily = "";

        #endregion

        #region Properties

        public eConnectionStatus ConnectionStatus
        {
            get { return m_eConnectionStatus; }
            set { m_eConnectionStatus = value; }
        }

        public byte[] GWYMAC
        {
            get { return m_GWYMAC; }
            set { m_GWYMAC = value; }
        }

        public string GWYIPAddress
        {
            get { return m_GWYIPAddress; }
            set { m_GWYIPAddress = value; }
        }

        public string GWYIPAddressFamily
        {
            get { return m_GWYIPAddressFamily; }
            set { m_GWYIPAddressFamily = value; }
        }

        #endregion

        #region Constructors

        public eDHSP_GatewayConnectionStatus(eMessageClass eMessageID)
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
        /// Returns every value of eGatewayConnectionStatus, ESGIP_GWYCONNNONE included; the local
        /// variable is used only to obtain the enum type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eGatewayConnectionStatus eEnum = eGatewayConnectionStatus.ESGIP_GWYCONNNONE;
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
                eGatewayConnectionStatus eAttri = (eGatewayConnectionStatus)ID;

                switch (eAttri)
                {
                    case eGatewayConnectionStatus.ESGIP_GWYCONNSTATUS:

                        byte[] byteArray = new byte[0];
                        byteArray = (byte[])oData;

                        byte newVal = new byte();
                        object dummy = newVal;
                        // Reads one byte from the payload into dummy, then converts and casts it.
                        // A byte 0x01 gives ONLINE, while a byte such as 0x05 is cast without a
                        // check and matches no named member.
                        DeSerialize(ref byteArray, 0x01, newVal.GetType(),
                            ref dummy);
                        newVal = Convert.ToByte(dummy);
                        ConnectionStatus = (eConnectionStatus)newVal;
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYMAC:
                        GWYMAC = new byte[6];
                        // The property ends up referencing the caller's array itself, not a copy,
                        // whatever its length.
                        GWYMAC = (byte[])oData;
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIP:
                        byte[] arr1 = (byte[])oData;
                        // Bytes are decoded as UTF-8 unchanged, so trailing zero bytes stay in the
                        // string; a null payload makes GetString throw, which the catch turns into
                        // false.
                        GWYIPAddress = System.Text.Encoding.UTF8.GetString(arr1);
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIPFAMILY:
                        byte[] arr2 = (byte[])oData;
                        GWYIPAddressFamily = System.Text.Encoding.UTF8.GetString(arr2);
                        break;
                    default:
                        // Unknown IDs, including ESGIP_GWYCONNNONE, leave every property untouched
                        // and report false.
                        bSt = false;
                        break;
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                // A payload that is not a byte array fails its cast and lands here with false; the
                // other properties keep their old values, but GWYMAC has already been reset to six
                // zero bytes.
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
                eGatewayConnectionStatus eAtt = (eGatewayConnectionStatus)ID;

                switch (eAtt)
                {
                    case eGatewayConnectionStatus.ESGIP_GWYMAC:
                        oData = GWYMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNSTATUS:
                        // Sent as an 8-bit bitmap of the enum's numeric value, so the default
                        // UNDEFINED goes out as byte 99.
                        AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                        oData = (byte)ConnectionStatus;

                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIP:
                        AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        // Encoded as plain UTF-8 bytes with no terminator or length prefix; the
                        // default empty string yields a zero-length array.
                        oData = System.Text.Encoding.UTF8.GetBytes(GWYIPAddress);
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIPFAMILY:
                        AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        oData = System.Text.Encoding.UTF8.GetBytes(GWYIPAddressFamily);
                        break;
                    default:
                        bSt = false;
                        break;
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                m_EventLog.LogError("eDHSP_GatewayConnectionStatus:MapToAttributs failed: ", ex);
            }
            return bSt;
        }

        #endregion 
    }
}
