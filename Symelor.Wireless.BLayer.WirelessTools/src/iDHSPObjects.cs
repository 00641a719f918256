/*
 * Wraps one iDHSP message object so that it can be created, parsed from bytes and turned back into
 * bytes. A message is put in place in one of three ways: the message-class constructor builds it
 * through iDHSP.CreateMessageClass, DeSerialize fills it from a received buffer through
 * iDHSP.XDeSerialize, or SetMessage assigns it directly. Serialize turns it back into bytes
 * through XSerialize. Both the parse and the build record the total length and the attribute
 * count, which ToString reports. Two iDHSP subclasses turn numbered attributes into properties in
 * MapFromAttributs, checking the transaction ID before their own enum, and turn properties back
 * into a value plus a ZCL attribute type in MapToAttributs. Two small holders carry raw byte
 * buffers.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;
//=============================================================================
using Symelor.Framework.Toolbox;
//=============================================================================

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Holds a single message object plus operator, site, door and device context values; the code
    /// shown only stores those context values and never reads them itself.
    /// </summary>
    [System.Serializable]
    public class M_iDHSP
    {
        /// <summary>
        /// Stays null until SetMessageClass succeeds, SetMessage assigns a message or XDeSerialize
        /// fills it. Serialize, GetMessageType and GetMessageClass dereference it directly, so a
        /// message must be in place before any of them is called.
        /// </summary>
        iDHSP m_MsgObj;
        /// <summary>
        /// Set from the received buffer length in DeSerialize and from the produced buffer length
        /// in Serialize; ToString is its only reader here.
        /// </summary>
        UInt32 m_TotalMsgLength;
        /// <summary>
        /// Passed by reference to XDeSerialize and XSerialize, which are the only places that set
        /// it; it holds the attribute count of the most recent parse or build.
        /// </summary>
        UInt16 m_TotalNumberOfAttributs;
        /// <summary>
        /// Marked NonSerialized, so after a binary deserialization this field comes back null,
        /// because no constructor runs to recreate the log.
        /// </summary>
        [NonSerialized]
        private LogMessages m_EventLog;
        /// <summary>
        /// Only stored and exposed through OnStartUp; nothing in this class reads it.
        /// </summary>
        [NonSerialized]
        private bool m_OnStartUp;
        /// <summary>
        /// Protected access to the same log instance that is passed on to CreateMessageClass and
        /// XDeSerialize.
        /// </summary>
        protected LogMessages LogEvent
        {
            set { m_EventLog = value; }
            get { return m_EventLog; }
        }
        public bool OnStartUp
        {
            set { m_OnStartUp = value; }
            get { return m_OnStartUp; }
        }

        /// <summary>
        /// The operator, site, door and device fields below are plain storage; no shown method
        /// reads them or checks their values.
        /// </summary>
        private int m_uiOperatorID;

        private int m_CodeCount;

        public int CodeCount
        {
            get { return m_CodeCount; }
            set { m_CodeCount = value; }
        }

        public int OperatorID
        {
            set { m_uiOperatorID = value; }
            get { return m_uiOperatorID; }
        }


        private string m_sOperatorName = String.Empty;
        public string OperatorName
        {
            set { m_sOperatorName = value; }
            get { return m_sOperatorName; }
        }


        private int m_SiteID;

        public int SiteID
        {
            set { m_SiteID = value; }
            get { return m_SiteID; }
        }


        private int m_DoorID;

        public int DoorID
        {
            set { m_DoorID = value; }
            get { return m_DoorID; }
        }


        /// <summary>
        /// This is the SiteName for the device encoded with the Data
        /// </summary>
        private string m_SiteName = String.Empty;
        public string SiteName
        {
            set { m_SiteName = value; }
            get { return m_SiteName; }
        }

        /// <summary>
        /// This is the DoorName for the device encoded with the Data
        /// </summary>
        private string m_DoorName = String.Empty;
        public string DoorName
        {
            set { m_DoorName = value; }
            get { return m_DoorName; }
        }

        private UInt32 m_DeviceID;
        public UInt32 DeviceID
        {
            set { m_DeviceID = value; }
            get { return m_DeviceID; }
        }

        /// <summary>
        /// Starts true on construction. Because it is NonSerialized and its initializer does not
        /// run during a binary deserialization, it comes back false after one.
        /// </summary>
        [NonSerialized]
        public bool RequestStatusAllReport = true;

        /// <summary>
        /// Runs the Init hook first, then creates a log named "Wireless"; no message object is
        /// created, so one must be supplied later through DeSerialize or SetMessage.
        /// </summary>
        public M_iDHSP()
        {
            Init();
            m_EventLog = new LogMessages("Wireless");
        }

        /// <summary>
        /// The log must exist before SetMessageClass, because that method passes m_EventLog to
        /// CreateMessageClass. Swapping these two lines would hand it a null log.
        /// </summary>
        public M_iDHSP(eEncoderMessageClass eMsg)
        {
            Init();
            m_EventLog = new LogMessages("Encoder");
            SetMessageClass(eMsg);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="inEventLog"></param>
        public M_iDHSP(LogMessages inEventLog)
        {
            if (inEventLog != null)
            {
                m_EventLog = inEventLog;
            }
        }

        /// <summary>
        /// Returns the result of HexEncoding.CompareByteArrays unchanged, as a static helper for
        /// callers comparing raw buffers.
        /// </summary>
        public static bool CompArrays(byte[] a1, byte[] a2)
        {
            if(HexEncoding.CompareByteArrays(a1, a2))
                return true;
            return false;
        }
        /// <summary>
        /// Empty virtual hook called from the first two constructors. Because it is called from a
        /// constructor, an override in a subclass of M_iDHSP runs before that subclass's own
        /// constructor body.
        /// </summary>
        protected virtual void Init()
        {
        }

        /// <summary>
        /// Returns an empty string when no message is in place. Otherwise it builds one line per
        /// field, each ending in "\n". The length and attribute counts shown are whatever the last
        /// Serialize or DeSerialize left, not values recomputed from the current message.
        /// </summary>
        public override string ToString()
        {
            string sMsg = String.Empty;

            if (null != m_MsgObj)
            {
                sMsg += "Message Type =" + m_MsgObj.MessageClass.ToString() + "\n";
                sMsg += "Message Length =" + m_TotalMsgLength.ToString() + "\n";
                sMsg += "# of Attributs =" + m_TotalNumberOfAttributs.ToString() + "\n";
                sMsg += "Message Time ="
                    + m_MsgObj.MessageTime.ToShortDateString()
                    + " " + m_MsgObj.MessageTime.ToLongTimeString()
                    + "\n";
                // Renders EncoderUniqueID as a hex display string through the ref output of
                // ConvertByteArrayToHexDisplayString.
                HexEncoding hexEncoder = new HexEncoding();
                string sData = String.Empty;
                hexEncoder.ConvertByteArrayToHexDisplayString(m_MsgObj.EncoderUniqueID, ref sData);
                sMsg += "Encoder Unique ID =" + sData + "\n";
                sMsg += "Transaction ID =" + m_MsgObj.TransactionID.ToString() + "\n";
            }

            return sMsg;

        }
        
        /// <summary>
        /// The length is recorded before parsing, so it is updated even when XDeSerialize returns
        /// false. A null RecvBuf throws at .Length before anything else happens. The parser is
        /// handed a fresh copy, so whatever it does to that array never reaches the caller's
        /// RecvBuf.
        /// </summary>
        public bool DeSerialize(byte[] RecvBuf, bool bUseEncryption)
        {
            m_TotalMsgLength = (UInt32)RecvBuf.Length;
            byte[] sendBuf = new byte[m_TotalMsgLength];
            RecvBuf.CopyTo(sendBuf, 0);
            // XDeSerialize replaces m_MsgObj and the attribute count by reference; its boolean
            // result is returned as this method's result.
            return iDHSP.XDeSerialize(sendBuf, bUseEncryption, m_EventLog, ref m_TotalNumberOfAttributs, ref m_MsgObj);
            
        }

        /// <summary>
        /// XSerialize sets the attribute count by reference while building the bytes, and the total
        /// length is then taken from the result. For example, a 40-byte output leaves
        /// m_TotalMsgLength at 40.
        /// </summary>
        public byte[] Serialize(bool bEncrypt)
        {
            byte[] buff;

            buff = m_MsgObj.XSerialize(ref m_TotalNumberOfAttributs, bEncrypt);

            m_TotalMsgLength = Convert.ToUInt32(buff.Length);
            
            return buff;
        }


        /// <summary>
        /// Returns the held instance itself, so changes the caller makes to it show in later
        /// Serialize calls.
        /// </summary>
        public iDHSP GetMessage()
        {
            return m_MsgObj;
        }

        /// <summary>
        /// Use this to stimulate the object with a reply message as a preview
        /// to major changes in processing
        /// </summary>
        /// <param name="ANewMessage">The Reply</param>
        public void SetMessage(iDHSP ANewMessage)
        {
            m_MsgObj = ANewMessage;
        }

        public Type GetMessageType()
        {
            return m_MsgObj.GetType();
        }
        
        public eEncoderMessageClass GetMessageClass()
        {
            return m_MsgObj.MessageClass;
        }

        /// <summary>
        /// MessageTime is stamped with local time only when CreateMessageClass reports success; on
        /// failure m_MsgObj is left as that call set it.
        /// </summary>
        private void SetMessageClass(eEncoderMessageClass eMsg)
        {
            if(iDHSP.CreateMessageClass(eMsg, m_EventLog, ref m_MsgObj))
            {
                m_MsgObj.MessageTime = DateTime.Now;
            }
        }



        
        private static void LogExceptionMsg(Exception e)
        {
        }


        
    }

    /// <summary>
    /// This object is used for Encoding MIFARE Express Cards through the Wireless Encoder.  The main difference
    /// between this class and the iDHSP_EncodeHotelCard is that there are no room keys or flags in this data, and,
    /// two, the card data is stored in the application data rather than UII
    /// </summary>
    [System.Serializable]
    public class iDHSP_EncodeMIFAREExpress : iDHSP
    {
        /// <summary>
        /// Attribute IDs start at 1024, so the three values are 1024, 1025 and 1026. These are the
        /// only IDs the switches in this class recognise, apart from the transaction ID.
        /// </summary>
        public enum eEncodeMIFAREExpressAttributes
        {
            OSGIP_ENCODE_MIFARE_EXPRESS_LACS_APPDATA = 1024,
            OSGIP_ENCODE_MIFARE_EXPRESS_POS_APPDATA,
            OSGIP_ENCODE_MIFARE_EXPRESS_CARD_OPTIONS
        };

        private byte[] m_LACSAppData;
        public byte[] LACSAppData
        {
            get { return m_LACSAppData; }
            set { m_LACSAppData = value; }
        }

        private byte[] m_POSAppData;

        public byte[] POSAppData
        {
            get { return m_POSAppData; }
            set { m_POSAppData = value; }
        }

        /// <summary>
        /// Holds a combination of the option constants below, sent as a 16-bit unsigned attribute.
        /// </summary>
        private UInt16 m_CardOptions; //bits; 0 = guest, 1 = staff, 2 = access_tracking

        public UInt16 CardOptions
        {
            get { return m_CardOptions; }
            set { m_CardOptions = value; }
        }

        /// <summary>
        /// Guest is the value 0, meaning no option bits are set. Staff sets bit 0 (value 1) and
        /// access tracking sets bit 1 (value 2), so a staff card with access tracking has
        /// CardOptions equal to 3.
        /// </summary>
        public const UInt16 GuestCardOptions = 0;

        public const UInt16 StaffCardOption = 1 << 0;

        public const UInt16 AccessTrackingCardOption = 1 << 1;
        

        /// <summary>
        /// The base constructor receives the message class; Init then runs again at this level, and
        /// here it only forwards to base.Init.
        /// </summary>
        public iDHSP_EncodeMIFAREExpress(eEncoderMessageClass eMessageID)
            :
            base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Returns every value of the attribute enum, found through the runtime type of one sample
        /// member, so the result is the three IDs 1024, 1025 and 1026.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eEncodeMIFAREExpressAttributes attr = eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_LACS_APPDATA;
            return System.Enum.GetValues(attr.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Reports one item for this message class.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// The transaction ID is checked before the switch because its ID comes from
        /// eAttributeTypes, not from this class's enum. It is decoded into a UInt32 sized by
        /// Marshal.SizeOf, which is 4 bytes. An ID that matches no case leaves bSuccess false. If
        /// oData is not a byte array, the cast throws, and the error is logged and false is
        /// returned.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            int len = 0;
            bool bSuccess = false;
            try
            {
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {
                    byte[] tmpData = (byte[])oData;
                    object curProperty = TransactionID;
                    DeSerialize(ref tmpData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref curProperty);
                    TransactionID = Convert.ToUInt32(curProperty);
                    bSuccess = true;
                    return bSuccess;
                }
                // The length is read here, before the switch, so a non-array oData fails at this
                // point and is caught below.
                len = ((byte[])oData).Length;
                switch ((eEncodeMIFAREExpressAttributes)ID)
                {
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_LACS_APPDATA:
                        // The new array is replaced on the next line, so the property ends up
                        // referencing the caller's oData array itself; later changes to that array
                        // show through LACSAppData. POSAppData below behaves the same way.
                        LACSAppData = new byte[len];
                        LACSAppData = (byte[])oData;
                        bSuccess = true;
                        break;
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_POS_APPDATA:
                        POSAppData = new byte[len];
                        POSAppData = (byte[])oData;
                        bSuccess = true;
                        break;
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_CARD_OPTIONS:
                        // CardOptions is decoded from 2 bytes, the Marshal.SizeOf of UInt16, and
                        // converted back with Convert.ToUInt16.
                        byte[] tmpData = (byte[])oData;
                        object curProperty = CardOptions;
                        DeSerialize(ref tmpData, Marshal.SizeOf(CardOptions), CardOptions.GetType(), ref curProperty);
                        CardOptions = Convert.ToUInt16(curProperty);
                        bSuccess = true;
                        break;
                }
            }
            catch (Exception e)
            {
                bSuccess = false;
                m_EventLog.LogError("iDHSP_EncodeMIFAREExpress:MapFromAttributs failed: ", e);
            }
            return bSuccess;
        }

        /// <summary>
        /// Fills oData and AType for one attribute ID. Both arrays go out as octet strings, and
        /// CardOptions goes out as a boxed UInt16 tagged INT16U. An unknown ID hits the default
        /// case and returns false with oData and AType left unchanged.
        /// </summary>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bSuccess = false;
            try
            {
                switch ((eEncodeMIFAREExpressAttributes)ID)
                {
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_LACS_APPDATA:
                        // Hands out the stored array reference, which may be null if no data was
                        // ever set or received.
                        oData = LACSAppData;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        bSuccess = true;
                        break;
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_POS_APPDATA:
                        oData = POSAppData;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        bSuccess = true;
                        break;
                    case eEncodeMIFAREExpressAttributes.OSGIP_ENCODE_MIFARE_EXPRESS_CARD_OPTIONS:
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        oData = CardOptions;
                        bSuccess = true;
                        break;
                    default:
                        bSuccess = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bSuccess = false;
                m_EventLog.LogError("iDHSP_EncodeMIFAREExpress:MapToAttributs failed: ", e);

            }
            return bSuccess;
        }
    }











    /// <summary>
    /// Holds encoder network and behaviour settings and exchanges them as numbered configuration
    /// attributes in both directions.
    /// </summary>
    [System.Serializable]
    public class iDHSP_EncoderConfiguration : iDHSP
    {
        #region Definitions
        /// <summary>
        /// IDs start at 256, so the fourteen values run from 256 (server name) to 269 (security
        /// options).
        /// </summary>
        public enum eEncoderConfigurationAttributes
        {
            ESGIP_CONFIG_ACS_SERVER_NAME = 256,
            ESGIP_CONFIG_ACS_SERVER_STATIC_IP,
            ESGIP_CONFIG_DEFAULT_GATEWAY_IP,
            ESGIP_CONFIG_SUBNET_MASK,
            ESGIP_CONFIG_ENCODER_STATIC_IP,
            ESGIP_CONFIG_LOCAL_DNS_IP,
            ESGIP_CONFIG_SERVER_PORT,
            ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT,
            ESGIP_CONFIG_MESSAGE_RETRY,
            ESGIP_CONFIG_DESELECT_TIMEOUT,
            ESGIP_CONFIG_ENCODER_MODE,
            ESGIP_CONFIG_ENCODER_IF_TYPE,
            ESGIP_CONFIG_ENCODER_OPTIONS,
            ESGIP_CONFIG_ENCODER_SECURITY_OPTIONS
        }
        #endregion

        #region Member Variables

        /// <summary>
        /// Addresses and the mask are stored as 32-bit numbers and exchanged as INT32U attributes;
        /// no dotted-string form is produced here.
        /// </summary>
        private UInt32 m_ACSServerStaticIP;
        private UInt32 m_DefaultGatewayIP;
        private UInt32 m_SubnetMask;
        private UInt32 m_EncoderStaticIP;
        private UInt32 m_LocalDNSIP;
        private byte m_EncoderMode;
        private byte m_EncoderIFType;
        private UInt32 m_EncoderOptions;
        /// <summary>
        /// Stays null until assigned through SecurityOptions or received in MapFromAttributs.
        /// </summary>
        private byte[] m_bSecurityOptions;
        /// <summary>
        /// Defaults are a server name of "AtlasServer", port 28000, ack and deselect timeouts of 30
        /// and three retries. All address fields, the mode, the interface type and the options
        /// start at 0.
        /// </summary>
        private string m_ACSServerName = "AtlasServer";
        private UInt32 m_ServerPort = 28000;
        private byte m_MessageAckTimeout = 30;
        private byte m_MessageRetry = 3;
        private byte m_DeselectTimeout = 30;

        #endregion

        public string ACSServerName
        {
            get { return m_ACSServerName; }
            set { m_ACSServerName = value; }
        }

        public UInt32 ACSServerStaticIP
        {
            get { return m_ACSServerStaticIP; }
            set { m_ACSServerStaticIP = value; }
        }
        public UInt32 DefaultGatewayIP
        {
            get { return m_DefaultGatewayIP; }
            set { m_DefaultGatewayIP = value; }
        }
        public UInt32 SubnetMask
        {
            get { return m_SubnetMask; }
            set { m_SubnetMask = value; }
        }
        public UInt32 EncoderStaticIP
        {
            get { return m_EncoderStaticIP; }
            set { m_EncoderStaticIP = value; }
        }
        public UInt32 LocalDNSIP
        {
            get { return m_LocalDNSIP; }
            set { m_LocalDNSIP = value; }
        }
        public UInt32 ServerPort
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

        public byte EncoderIFType
        {
            get { return m_EncoderIFType; }
            set { m_EncoderIFType = value; }
        }

        public UInt32 EncoderOptions
        {
            get { return m_EncoderOptions; }
            set { m_EncoderOptions = value; }
        }
        public byte[] SecurityOptions
        {
            get { return m_bSecurityOptions; }
            set { m_bSecurityOptions = value; }
        }

        /// <summary>
        /// Passes the message class to the base constructor, then runs Init, which only forwards to
        /// base.Init.
        /// </summary>
        public iDHSP_EncoderConfiguration(eEncoderMessageClass eMessageID)
            :
            base(eMessageID)
        {
            Init();
        }

        #region .: Methods :.

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Returns all fourteen enum values, found through the runtime type of one sample member.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eEncoderConfigurationAttributes attr = eEncoderConfigurationAttributes.ESGIP_CONFIG_ACS_SERVER_NAME;
            return System.Enum.GetValues(attr.GetType());
        }

        /// <summary>
        /// Reports one item for this message class.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// The transaction ID is checked first because it is not part of this class's enum. Each
        /// numeric attribute is then decoded by DeSerialize sized from its current property: 4
        /// bytes for the UInt32 fields and 1 byte for the byte fields. The result is converted back
        /// to that type. Any exception, such as a failed cast of oData, is logged and false is
        /// returned.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bSuccess = false;
            try
            {
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {
                    byte[] tmpData = (byte[])oData;
                    object curProperty = TransactionID;
                    DeSerialize(ref tmpData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref curProperty);
                    TransactionID = Convert.ToUInt32(curProperty);
                    bSuccess = true;
                    return bSuccess;
                }
                switch ((eEncoderConfigurationAttributes)ID)
                {
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ACS_SERVER_NAME:
                        // The whole array is decoded as UTF-8 with no length prefix removed, so
                        // every received byte becomes part of ACSServerName.
                        byte[] tmpData = (byte[])oData;
                        ACSServerName = Encoding.UTF8.GetString(tmpData);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ACS_SERVER_STATIC_IP:
                        // tmpData and curProperty are declared in earlier case sections, and the
                        // whole switch shares one scope. Later cases can reuse the names but must
                        // assign them before use, which is why each case repeats the assignment.
                        tmpData = (byte[])oData;
                        object curProperty = ACSServerStaticIP;
                        DeSerialize(ref tmpData, Marshal.SizeOf(ACSServerStaticIP), ACSServerStaticIP.GetType(), ref curProperty);
                        ACSServerStaticIP = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP:
                        tmpData = (byte[])oData;
                        curProperty = DefaultGatewayIP;
                        DeSerialize(ref tmpData, Marshal.SizeOf(DefaultGatewayIP), DefaultGatewayIP.GetType(), ref curProperty);
                        DefaultGatewayIP = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK:
                        tmpData = (byte[])oData;
                        curProperty = SubnetMask;
                        DeSerialize(ref tmpData, Marshal.SizeOf(SubnetMask), SubnetMask.GetType(), ref curProperty);
                        SubnetMask = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_STATIC_IP:
                        tmpData = (byte[])oData;
                        curProperty = EncoderStaticIP;
                        DeSerialize(ref tmpData, Marshal.SizeOf(EncoderStaticIP), EncoderStaticIP.GetType(), ref curProperty);
                        EncoderStaticIP = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_LOCAL_DNS_IP:
                        tmpData = (byte[])oData;
                        curProperty = LocalDNSIP;
                        DeSerialize(ref tmpData, Marshal.SizeOf(LocalDNSIP), LocalDNSIP.GetType(), ref curProperty);
                        LocalDNSIP = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT:
                        tmpData = (byte[])oData;
                        curProperty = ServerPort;
                        // ServerPort is a UInt32, so the port is read from 4 bytes even though
                        // typical port values fit in 2.
                        DeSerialize(ref tmpData, Marshal.SizeOf(ServerPort), ServerPort.GetType(), ref curProperty);
                        ServerPort = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT:
                        tmpData = (byte[])oData;
                        curProperty = MessageAckTimeout;
                        DeSerialize(ref tmpData, Marshal.SizeOf(MessageAckTimeout), MessageAckTimeout.GetType(), ref curProperty);
                        MessageAckTimeout = Convert.ToByte(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_MESSAGE_RETRY:
                        tmpData = (byte[])oData;
                        curProperty = MessageRetry;
                        DeSerialize(ref tmpData, Marshal.SizeOf(MessageRetry), MessageRetry.GetType(), ref curProperty);
                        MessageRetry = Convert.ToByte(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_DESELECT_TIMEOUT:
                        tmpData = (byte[])oData;
                        curProperty = DeselectTimeout;
                        DeSerialize(ref tmpData, Marshal.SizeOf(DeselectTimeout), DeselectTimeout.GetType(), ref curProperty);
                        DeselectTimeout = Convert.ToByte(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_MODE:
                        tmpData = (byte[])oData;
                        curProperty = EncoderMode;
                        DeSerialize(ref tmpData, Marshal.SizeOf(EncoderMode), EncoderMode.GetType(), ref curProperty);
                        EncoderMode = Convert.ToByte(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_IF_TYPE:
                        // The interface type is accepted only when CurProductType equals
                        // IPEncoder. For any other product, bSuccess stays false and
                        // m_EncoderIFType keeps its previous value.
                        if (CurProductType.Equals(eProductTypwe.IPEncoder))
                        {
                            tmpData = (byte[])oData;
                            curProperty = m_EncoderIFType;
                            DeSerialize(ref tmpData, Marshal.SizeOf(m_EncoderIFType), m_EncoderIFType.GetType(), ref curProperty);
                            m_EncoderIFType = Convert.ToByte(curProperty);
                            bSuccess = true;
                        }
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_OPTIONS:
                        tmpData = (byte[])oData;
                        curProperty = EncoderOptions;
                        DeSerialize(ref tmpData, Marshal.SizeOf(EncoderOptions), EncoderOptions.GetType(), ref curProperty);
                        EncoderOptions = Convert.ToUInt32(curProperty);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_SECURITY_OPTIONS:
                        // Stores the received array reference itself rather than a copy.
                        m_bSecurityOptions = (byte[])oData;
                        bSuccess = true;
                        break;
                    // Any ID outside the enum, other than the transaction ID handled above,
                    // returns false.
                    default:
                        bSuccess = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bSuccess = false;
                m_EventLog.LogError("iDHSP_EncoderConfiguration:MapFromAttributs failed: ", e);
            }
            return bSuccess;
        }

        /// <summary>
        /// Maps each configuration ID to a value and a ZCL type. The name becomes a character
        /// string, addresses and port become INT32U, timeouts, retries and interface type become
        /// INT8U, the mode becomes ENUM8 and the options become BITMAP32. There is no default case,
        /// so an unknown ID returns false with oData and AType left unchanged.
        /// </summary>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bSuccess = false;
            try
            {
                switch ((eEncoderConfigurationAttributes)ID)
                {
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ACS_SERVER_NAME:
                        AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        // The name is sent as its UTF-8 bytes. If ACSServerName is null, GetBytes
                        // throws, and the catch below logs the error and returns false.
                        oData = Encoding.UTF8.GetBytes(ACSServerName);
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ACS_SERVER_STATIC_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = ACSServerStaticIP;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = DefaultGatewayIP;
                        bSuccess = true;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = SubnetMask;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_STATIC_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = EncoderStaticIP;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_LOCAL_DNS_IP:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = LocalDNSIP;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT:
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        oData = ServerPort;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = MessageAckTimeout;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_MESSAGE_RETRY:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = MessageRetry;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_DESELECT_TIMEOUT:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = DeselectTimeout;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_MODE:
                        AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        oData = EncoderMode;
                        bSuccess = true;
                        break;
                    // Unlike MapFromAttributs, this direction sends the interface type for every
                    // product type.
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_IF_TYPE:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = m_EncoderIFType;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_OPTIONS:
                        AType = eAttributeTypes.ZCL_BITMAP32_ATTRIBUTE_TYPE;
                        oData = EncoderOptions;
                        bSuccess = true;
                        break;
                    case eEncoderConfigurationAttributes.ESGIP_CONFIG_ENCODER_SECURITY_OPTIONS:
                        // Sends the stored array as is, which is null if security options were
                        // never set or received.
                        oData = m_bSecurityOptions;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        bSuccess = true;
                        break;
                }
            }
            catch (Exception e)
            {
                bSuccess = false;
                m_EventLog.LogError("iDHSP_EncoderConfiguration:MapToAttributs failed: ", e);

            }
            return bSuccess;
        }

        #endregion
    }





    /// <summary>
    /// This structure corresponds to the sbuf_def in Helper Functions
    /// </summary>
    public struct sbuf
    {
        /// <summary>
        /// The auto-property's backing array is null in a default instance until it is assigned.
        /// </summary>
        public byte[] buf { get; set; }
    }

    /// <summary>
    /// This structure corresponds to the MHAL__HUB_COMMISSION_EX in Helper functions
    /// this structure is used for sending a wireless Hub Proprietary Message
    /// </summary>
    public class MHAL_HUB_COMMISSION_EX
    {
        /// <summary>
        /// Size and data are set independently; nothing shown keeps Size equal to data.Length.
        /// </summary>
        public Int32 Size;
        public byte[] data;
    }
}
