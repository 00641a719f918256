/*
 * Holds the network and timing settings for a commissioning keycard and converts them to and from
 * attribute values keyed by the IDs 0x0100 to 0x010a. MapFromAttributs takes one attribute ID with
 * its raw bytes and decodes it into the matching field through the base DeSerialize.
 * MapToAttributs does the reverse, handing back the field value together with the attribute type
 * it is sent as. The two methods share only the private fields behind the properties, so values
 * decoded from one message are what the next MapToAttributs call returns. Fields not yet set keep
 * the defaults declared below.
 */
using System;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class iDHSP_CreateCommissioningKeycard : iDHSP
    {
        #region Enumerations
        /// <summary>
        /// Attribute IDs, one per setting. Both switch statements cast the incoming ushort to this
        /// enum, so an ID missing here reaches the default branch. ClassAttributeEnumType returns
        /// all eleven values.
        /// </summary>
        public enum eCreateCommissioningKeycardAttributes
        {
            ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_NAME           = 0x0100,
            ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_STATIC_IP      = 0x0101,
            ESGIP_CREATE_COMMISS_CARD_DEFAULT_GATEWAY_IP        = 0x0102,
            ESGIP_CREATE_COMMISS_CARD_SUBNET_MASK               = 0x0103,
            ESGIP_CREATE_COMMISS_CARD_ENCODER_STATIC_IP         = 0x0104,
            ESGIP_CREATE_COMMISS_CARD_LOCAL_DNS_IP              = 0x0105,
            ESGIP_CREATE_COMMISS_CARD_SERVER_PORT               = 0x0106,
            ESGIP_CREATE_COMMISS_CARD_MESSAGE_ACK_TIMEOUT       = 0x0107,
            ESGIP_CREATE_COMMISS_CARD_MESSAGE_RETRY             = 0x0108,
            ESGIP_CREATE_COMMISS_CARD_DESELECT_TIMEOUT          = 0x0109,
            ESGIP_CREATE_COMMISS_CARD_ENCODER_MODE              = 0x010a
        }

        #endregion Enumerations
        
        #region Member(s)
        /// <summary>
        /// The five address fields are 32-bit values that start at 0. MapToAttributs sends them
        /// unchanged as ZCL_INT32U if nothing has set them.
        /// </summary>
        private uint   m_ACSServerStaticIP  = 0;
        private uint   m_DefaultGatewayIP   = 0;
        private uint   m_SubnetMask         = 0;
        private uint   m_EncoderStaticIP    = 0;
        private uint   m_LocalDNSIP         = 0;

        /// <summary>
        /// These defaults apply until an incoming attribute overwrites them. The port is held as a
        /// uint and travels as a 32-bit value, even though 28000 would fit in 16 bits.
        /// </summary>
        private string m_ACSServerName       = "AtlasServer";
        private uint   m_ServerPort          = 28000;

        /// <summary>
        /// Each single-byte setting is decoded from one byte and sent as an 8-bit attribute, so its
        /// range is 0 to 255. The defaults of 30, 3 and 30 stay until overwritten.
        /// </summary>
        private byte   m_MessageAckTimeout  = 30;
        private byte   m_MessageRetry       = 3;
        private byte   m_DeselectTimeout    = 30;
        private byte   m_EncoderMode        = 0;
        #endregion Member(s)

        #region Accessor Method(s)
        public string ACSServerName
        {
            get { return m_ACSServerName; }
            set { m_ACSServerName = value; }
        }

        public uint ACSServerStaticIP
        {
            get { return m_ACSServerStaticIP; }
            set { m_ACSServerStaticIP = value; }
        }

        public uint DefaultGatewayIP
        {
            get { return m_DefaultGatewayIP; }
            set { m_DefaultGatewayIP = value; }
        }

        public uint SubnetMask
        {
            get { return m_SubnetMask; }
            set { m_SubnetMask = value; }
        }

        public uint EncoderStaticIP
        {
            get { return m_EncoderStaticIP; }
            set { m_EncoderStaticIP = value; }
        }

        public uint LocalDNSIP
        {
            get { return m_LocalDNSIP; }
            set { m_LocalDNSIP = value; }
        }

        public uint ServerPort
        {
            get { return m_ServerPort; }
            set { m_ServerPort = value; }
        }

        public byte MessageAckTimeout
        {
            get { return m_MessageAckTimeout; }
            set { m_MessageAckTimeout = value; }
        }

        public byte MessageRetry
        {
            get { return m_MessageRetry; }
            set { m_MessageRetry = value; }
        }

        public byte DeselectTimeout
        {
            get { return m_DeselectTimeout; }
            set { m_DeselectTimeout = value; }
        }

        public byte EncoderMode
        {
            get { return m_EncoderMode; }
            set { m_EncoderMode = value; }
        }
        #endregion Accessor Method(s)
        #region Constructor(s)
        /// <summary>
		/// constructor
		/// </summary>
		public iDHSP_CreateCommissioningKeycard(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init(); 
        }
		#endregion Constructor(s)

		#region Method(s)
        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Enum.GetValues on the type of eCS lists every attribute ID in ascending order, from
        /// 0x0100 (server name) to 0x010a (encoder mode). The local value only serves to obtain
        /// that type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eCreateCommissioningKeycardAttributes eCS = eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_NAME;
            return Enum.GetValues(eCS.GetType());
        }

        /// <summary>
        /// Reports one message item, unlike the zero reported by the payload-free acknowledgement
        /// messages.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// Decodes one attribute into its field and returns whether anything was stored. oData must
        /// be a byte array; any other object fails the cast, and the exception is logged and false
        /// returned.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bRVal = false;
            try
            {
                // Read in transaction ID
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {
                    // The transaction ID is checked first and outside the switch, so after it is
                    // decoded the same ID is still cast to the enum below. If it matches none of
                    // those cases, the default branch leaves bRVal true from here.
                    byte[] a = (byte[])oData;
                    object o = TransactionID;
                    // Marshal.SizeOf gives the byte count of TransactionID's type, so DeSerialize
                    // reads that many bytes and returns a boxed value, which is converted back on
                    // the next line.
                    DeSerialize(ref a, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);
                    bRVal = true;
                }

                // The cast does no validation. An ID such as 0x0200 becomes an unnamed enum value
                // and lands in default, leaving bRVal unchanged.
                eCreateCommissioningKeycardAttributes eID = (eCreateCommissioningKeycardAttributes)ID;
                switch (eID)
                {
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_NAME:
                        byte[] aName = (byte[])oData;
                        // The whole byte array is decoded as UTF-8, so every byte received becomes
                        // part of the name, including any trailing zero bytes, which turn into
                        // '\0' characters.
                        ACSServerName = Encoding.UTF8.GetString(aName);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_STATIC_IP:
                        byte[] aIP = (byte[])oData;
                        object oIP = ACSServerStaticIP;
                        // Marshal.SizeOf on a uint is 4, so four bytes are read from aIP. The same
                        // pattern repeats for the gateway, subnet, encoder, DNS and port fields
                        // below.
                        DeSerialize(ref aIP, System.Runtime.InteropServices.Marshal.SizeOf(ACSServerStaticIP), ACSServerStaticIP.GetType(), ref oIP);
                        ACSServerStaticIP = Convert.ToUInt32(oIP);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_DEFAULT_GATEWAY_IP:
                        byte[] aGW = (byte[])oData;
                        object oGW = DefaultGatewayIP;
                        DeSerialize(ref aGW, System.Runtime.InteropServices.Marshal.SizeOf(DefaultGatewayIP), DefaultGatewayIP.GetType(), ref oGW);
                        DefaultGatewayIP = Convert.ToUInt32(oGW);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_SUBNET_MASK:
                        byte[] aSM = (byte[])oData;
                        object oSM = SubnetMask;
                        DeSerialize(ref aSM, System.Runtime.InteropServices.Marshal.SizeOf(SubnetMask), SubnetMask.GetType(), ref oSM);
                        SubnetMask = Convert.ToUInt32(oSM);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ENCODER_STATIC_IP:
                        byte[] aEIP = (byte[])oData;
                        object oEIP = EncoderStaticIP;
                        DeSerialize(ref aEIP, System.Runtime.InteropServices.Marshal.SizeOf(EncoderStaticIP), EncoderStaticIP.GetType(), ref oEIP);
                        EncoderStaticIP = Convert.ToUInt32(oEIP);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_LOCAL_DNS_IP:
                        byte[] aDNS = (byte[])oData;
                        object oDNS = LocalDNSIP;
                        DeSerialize(ref aDNS, System.Runtime.InteropServices.Marshal.SizeOf(LocalDNSIP), LocalDNSIP.GetType(), ref oDNS);
                        LocalDNSIP = Convert.ToUInt32(oDNS);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_SERVER_PORT:
                        byte[] aSP = (byte[])oData;
                        object oSP = ServerPort;
                        DeSerialize(ref aSP, System.Runtime.InteropServices.Marshal.SizeOf(ServerPort), ServerPort.GetType(), ref oSP);
                        ServerPort = Convert.ToUInt32(oSP);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_MESSAGE_ACK_TIMEOUT:
                        byte[] aMAT = (byte[])oData;
                        object oMAT = MessageAckTimeout;
                        // For the byte-sized settings Marshal.SizeOf gives 1, so only one byte is
                        // taken. Convert.ToByte then restores the field's type from the boxed
                        // result.
                        DeSerialize(ref aMAT, System.Runtime.InteropServices.Marshal.SizeOf(MessageAckTimeout), MessageAckTimeout.GetType(), ref oMAT);
                        MessageAckTimeout = Convert.ToByte(oMAT);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_MESSAGE_RETRY:
                        byte[] aMR = (byte[])oData;
                        object oMR = MessageRetry;
                        DeSerialize(ref aMR, System.Runtime.InteropServices.Marshal.SizeOf(MessageRetry), MessageRetry.GetType(), ref oMR);
                        MessageRetry = Convert.ToByte(oMR);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_DESELECT_TIMEOUT:
                        byte[] aDT = (byte[])oData;
                        object oDT = DeselectTimeout;
                        DeSerialize(ref aDT, System.Runtime.InteropServices.Marshal.SizeOf(DeselectTimeout), DeselectTimeout.GetType(), ref oDT);
                        DeselectTimeout = Convert.ToByte(oDT);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ENCODER_MODE:
                        byte[] aMode = (byte[])oData;
                        object oMode = EncoderMode;
                        DeSerialize(ref aMode, System.Runtime.InteropServices.Marshal.SizeOf(EncoderMode), EncoderMode.GetType(), ref oMode);
                        EncoderMode = Convert.ToByte(oMode);
                        bRVal = true;
                        break;
                        // Unknown IDs are ignored here without logging. The method then returns
                        // false unless the transaction ID branch above has already set it to true.
                        default:
                            break;
                }
            }
            catch (Exception e)
            {
                // Cast and decode failures are logged through m_EventLog and reported as false. A
                // field is only assigned after its decode succeeds, so on failure it keeps its
                // previous value.
                bRVal = false;
                m_EventLog.LogError("iDHSP_CreateCommissioningKeycard:MapFromAttributs failed: ", e);
            }
            return bRVal;
        }

        /// <summary>
        /// Fills oData and AType for one attribute ID and returns true when the ID is one of the
        /// eleven settings. Unlike MapFromAttributs, there is no transaction ID branch here.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bRVal = false;
            try
            {
                eCreateCommissioningKeycardAttributes eID = (eCreateCommissioningKeycardAttributes)ID;
                switch (eID)
                {
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_NAME:
                        AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        // The name is sent as its UTF-8 bytes. A null name makes GetBytes throw,
                        // and the catch turns that into false.
                        oData = Encoding.UTF8.GetBytes(ACSServerName);
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ACS_SERVER_STATIC_IP:
                        // Every uint setting, including ServerPort, is boxed as a uint and tagged
                        // ZCL_INT32U.
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = ACSServerStaticIP;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_DEFAULT_GATEWAY_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = DefaultGatewayIP;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_SUBNET_MASK:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = SubnetMask;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ENCODER_STATIC_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = EncoderStaticIP;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_LOCAL_DNS_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = LocalDNSIP;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_SERVER_PORT:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = ServerPort;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_MESSAGE_ACK_TIMEOUT:
                        // Byte settings are tagged ZCL_INT8U, except EncoderMode, which goes as
                        // ZCL_ENUM8.
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = MessageAckTimeout;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_MESSAGE_RETRY:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = MessageRetry;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_DESELECT_TIMEOUT:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = DeselectTimeout;
                        bRVal = true;
                        break;
                    case eCreateCommissioningKeycardAttributes.ESGIP_CREATE_COMMISS_CARD_ENCODER_MODE:
                        AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        oData = EncoderMode;
                        bRVal = true;
                        break;
                    // An unlisted ID leaves oData and AType as the caller passed them and returns
                    // false.
                    default:
                        break;
                }
            } // try
            catch (Exception e)
            {
                // The failure is logged under this class's name and reported as false. AType may
                // already hold the new type, since it is assigned before GetBytes runs.
                bRVal = false;
                m_EventLog.LogError("iDHSP_CreateCommissioningKeycard:MapToAttributs failed: ", e);
            }// catch
            return bRVal;
        }
        #endregion Method(s)
    } // iDHSP_CreateCommissioningKeycard
} // namespace
