/*
 * Carries a gateway's connection state, MAC address, current IP text and IP address family, and
 * converts each to and from an attribute keyed by the IDs 0x2801 to 0x2804. MapFromAttributs
 * decodes the raw bytes of one attribute into a property, and MapToAttributs hands a property back
 * with its attribute type. The four fields are the only state the two methods share. Unlike the
 * keycard class, an ID this class does not recognise makes either method return false.
 */
using System;
using System.Text;
using Symelor.Framework.Toolbox; // use of StringValueAtrribute

namespace Symelor.Wireless.BLayer.WirelessTools
{
   
   /// <summary>
	/// Description of iDHSP_GatewayConnectionStatus.
    /// ESGIP_GWYCONNSTATUS              = 0x2802, // Gateway connection status
    /// ESGIP_GWYMAC                     = 0x2801, // MAC address of gateway device
    /// ESGIP_GWYCONNIP                  = 0x2803, // Current IP of gateway ("Unregistered" if not connected."Disconnected" if just disconnected)
    /// ESGIP_GWYCONNIPFAMILY            = 0x2804, // IP address family ("IPv4" or "IPv6")
    /// ESGIP_GWYCONNNONE                = 0x2000, // Undefined
	/// </summary>
    [Serializable]
    public class iDHSP_GatewayConnectionStatus : iDHSP
    {
        #region Enumerations
        /// <summary>
        /// Status codes carried in a single byte; the StringValue attribute attaches display text.
        /// UNDEFINED (0x63, decimal 99) is the starting value until a status attribute arrives.
        /// </summary>
        public enum eConnectionStatus
        {
            [StringValue("Offline")] OFFLINE = 0,
            [StringValue("Online")] ONLINE = 1,
            [StringValue("Undefined")] UNDEFINED = 0x63
        }

        /// <summary>
        /// Attribute IDs handled by this class. Enum.GetValues sorts by value, so
        /// ClassAttributeEnumType returns ESGIP_GWYCONNNONE (0x2000) first, then 0x2801 to 0x2804.
        /// 0x2000 has no case in either switch.
        /// </summary>
        public enum eGatewayConnectionStatus
        {
            ESGIP_GWYMAC                     = 0x2801, // MAC address of gateway device
            ESGIP_GWYCONNSTATUS              = 0x2802, // Gateway connection status
            ESGIP_GWYCONNIP                  = 0x2803, // Current IP of gateway ("Unregistered" if not connected."Disconnected" if just disconnected)
            ESGIP_GWYCONNIPFAMILY            = 0x2804, // IP address family ("IPv4" or "IPv6")
            ESGIP_GWYCONNNONE                = 0x2000, // Undefined
        }

        #endregion Enumerations

        #region Member(s)
        private eConnectionStatus m_eConnectionStatus = eConnectionStatus.UNDEFINED;
        /// <summary>
        /// The MAC starts as six zero bytes and the strings start empty; MapToAttributs sends them
        /// as they are if nothing has been decoded.
        /// </summary>
        private byte[] m_GWYMAC = new byte[6];
        private string m_GWYIPAddress = "";
        private string m_GWYIPAddressFamily = "";
        #endregion Member(s)

        #region Accessor Method(s)
        /// <summary>
        /// Connection Status
        /// </summary>
        public eConnectionStatus ConnectionStatus
        {
            get { return m_eConnectionStatus; }
            set { m_eConnectionStatus = value; }
        }

        /// <summary>
        /// Gateway MAC address
        /// </summary>
        public byte[] GWYMAC
        {
            get { return m_GWYMAC; }
            set { m_GWYMAC = value; }
        }

        /// <summary>
        /// Gateway IP address
        /// </summary>
        public string GWYIPAddress
        {
            get { return m_GWYIPAddress; }
            set { m_GWYIPAddress = value; }
        }

        /// <summary>
        /// Gateway IP address family
        /// </summary>
        public string GWYIPAddressFamily
        {
            get { return m_GWYIPAddressFamily; }
            set { m_GWYIPAddressFamily = value; }
        }
        #endregion Accessor Method(s)

        #region Constructor(s)
        /// <summary>
		/// constructor
		/// </summary>
		public iDHSP_GatewayConnectionStatus(eEncoderMessageClass eMessageID) : base(eMessageID)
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
            eGatewayConnectionStatus eCS = eGatewayConnectionStatus.ESGIP_GWYCONNNONE;
            return Enum.GetValues(eCS.GetType());
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// bRVal starts true, and only the default branch or an exception clears it. Any of the
        /// four listed IDs therefore counts as success once its cast and decode pass.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bRVal = true;

            try
            {
                eGatewayConnectionStatus eID = (eGatewayConnectionStatus)ID;
                switch (eID)
                {
                    case eGatewayConnectionStatus.ESGIP_GWYCONNSTATUS:
                        // ConnectionStatus
                        byte[] aCS = (byte[])oData;
                        byte nCS = 0;
                        object oCS = nCS;
                        // One byte is read and cast straight to eConnectionStatus without a range
                        // check. A 1 gives ONLINE, while a byte such as 5 is stored as an unnamed
                        // enum value.
                        DeSerialize(ref aCS, sizeof(byte), nCS.GetType(), ref oCS);
                        nCS = Convert.ToByte(oCS);
                        ConnectionStatus = (eConnectionStatus)nCS;
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYMAC:
                        // GWYMAC
                        GWYMAC = new byte[6];
                        // GWYMAC ends up referring to the incoming array itself, whatever its
                        // length, so later changes to that array show through the property.
                        GWYMAC = (byte[])oData;
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIP:
                        // GWYIPAddress
                        byte[] aGWYIPAddress = (byte[])oData;
                        // The IP text and the family are decoded from UTF-8 using every byte
                        // given.
                        GWYIPAddress = Encoding.UTF8.GetString(aGWYIPAddress);
                        break;
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIPFAMILY:
                        // GWYIPAddressFamily
                        byte[] aGWYIPAddressFamily = (byte[])oData;
                        GWYIPAddressFamily = Encoding.UTF8.GetString(aGWYIPAddressFamily);
                        break;
                    default:
                        // ESGIP_GWYCONNNONE and unlisted IDs are rejected here.
                        bRVal = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bRVal = false;
                m_EventLog.LogError("iDHSP_GatewayConnectionStatus:MapFromAttributs failed: ", e);
            }

            return bRVal;
        }

        /// <summary>
        /// Placing default first does not change matching. It is taken only when no case label
        /// equals the ID, and it returns false with oData and AType untouched.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bRVal = true;
            try
            {
                eGatewayConnectionStatus eID = (eGatewayConnectionStatus)ID;
                switch (eID)
                {
                    default:
                        {
                            bRVal = false;
                            break;
                        }
                    case eGatewayConnectionStatus.ESGIP_GWYMAC:
                        {
                            // Returns the stored array reference, so the caller receives the same
                            // array object held by the property.
                            oData = GWYMAC;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            break;
                        }
                    case eGatewayConnectionStatus.ESGIP_GWYCONNSTATUS:
                        {
                            AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                            // The status travels as its underlying byte under ZCL_BITMAP8; for
                            // example, ONLINE goes as 1 and UNDEFINED as 0x63.
                            oData = (byte)ConnectionStatus;
                            break;
                        }
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIP:
                        {
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                            // Strings are sent as UTF-8 bytes. Setting a property to null makes
                            // GetBytes throw, and the catch turns that into false.
                            oData = Encoding.UTF8.GetBytes(GWYIPAddress);
                            break;
                        }
                    case eGatewayConnectionStatus.ESGIP_GWYCONNIPFAMILY:
                        {
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                            oData = Encoding.UTF8.GetBytes(GWYIPAddressFamily);
                            break;
                        }
                } // switch
            } // try
            catch (Exception e)
            {
                bRVal = false;
                m_EventLog.LogError("iDHSP_GatewayConnectionStatus:MapToAttributs failed: ", e);
            }// catch
            return bRVal;
        }
        #endregion Method(s)

    } // iDHSP_GatewayConnectionStatus
} // namespace
