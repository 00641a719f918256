/*
 * Holds the settings for a gateway configuration message and converts them between attribute IDs
 * and values. MapToAttributs is asked one attribute ID at a time and either fills a typed outgoing
 * value or returns false to leave the attribute out. MapFromAttributs does the reverse, parsing
 * each incoming byte array into the matching property. JsonSerialization and JsonDeserialization
 * copy the DataMember properties to and from JSON. Init sets a time-base default that depends on
 * the wireless technology. The OnlyUpdatingCACert flag limits the outgoing attributes to the TLS
 * option and the CA certificate.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
	/// <summary>
	/// Only DataMember members reach JSON, so ServerName, LocalDomainName, TimeBaseEpochTime and
	/// OnlyUpdatingCACert are lost in a JSON round trip. DataContractJsonSerializer does not run
	/// constructors or field initialisers, so after JsonDeserialization every field missing from
	/// the JSON is zero or null.
	/// </summary>
	[Serializable]
	[DataContract (Name="uDHSP_GatewayConfiguration")]
	public class uDHSP_GatewayConfiguration : uDHSP
	{
		//DHSP vars
		ushort m_NewGatewayId;
		/// <summary>
		/// The IP fields, the port and the mask are sent as ZCL_INT32U. MapToAttributs treats a
		/// zero value as "not set" and does not send it.
		/// </summary>
		uint m_ServerStaticIp;
		uint m_ServerPort;
		uint m_DeviceStaticIp;
		uint m_DefaultGatewayIp;
		uint m_SubNetMask;
		uint m_LocalDnsIp;
		/// <summary>
		/// The ack timeout and the retry count are sent as one-byte INT8U values and are also
		/// skipped when zero.
		/// </summary>
		byte m_MessageAckTimeout;
		byte m_MessageRetry;
		/// <summary>
		/// This field has no initialiser, so it stays null until it is set. MapToAttributs skips it
		/// when it is null or empty.
		/// </summary>
		string m_LocalDomainName;
		/// <summary>
		/// A zero channel mask is not sent.
		/// </summary>
		uint m_ChannelMask;
		/// <summary>
		/// Unlike the IP fields, the mode and both intervals are sent even when they are zero.
		/// </summary>
		byte m_GatewayMode;
		byte m_StatusReportInterval;
		byte m_LinkStatusInterval;
		/// <summary>
		/// Init gives this field a default that depends on the technology. TimeBaseEpochTime reads
		/// and writes it through the DHSP conversion helpers.
		/// </summary>
		uint m_TimeBaseEpoch;
		/// <summary>
		/// The four reconnect values are sent as INT16U, even when they are zero.
		/// </summary>
		ushort m_ReconnectShort;
		ushort m_ReconnectAttempts;
		ushort m_ReconnectLong;
		ushort m_ReconnectDelta;
		byte m_ZigBeeKeyRotate;
		/// <summary>
		/// TLSOption is sent whatever the value of OnlyUpdatingCACert.
		/// </summary>
		byte m_TlsOption;

		public string ServerName {
			get {return m_ServerName;}
			set{ m_ServerName = value;}
		}
		/// <summary>
		/// The empty default counts as absent, so MapToAttributs leaves the server name out until a
		/// non-empty value is set.
		/// </summary>
		string m_ServerName = "";

		/// <summary>
		/// The IDs run without gaps from 0x0100 to 0x0119, 26 values in all. MapToAttributs and
		/// MapFromAttributs both switch on them, and ClassAttributeEnumType returns all of them.
		/// </summary>
		public enum eGatewayConfigurationAttributes : int
		{
			ESGIP_CONFIG_SERVER_NAME         = 0x0100,
			ESGIP_CONFIG_SERVER_STATIC_IP    = 0x0101,
			ESGIP_CONFIG_SERVER_PORT         = 0x0102,
			ESGIP_CONFIG_DEVICE_STATIC_IP    = 0x0103,
			ESGIP_CONFIG_DEFAULT_GATEWAY_IP  = 0x0104,
			ESGIP_CONFIG_SUBNET_MASK         = 0x0105,
			ESGIP_CONFIG_LOCAL_DNS_IP        = 0x0106,
			ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT = 0x0107,
			ESGIP_CONFIG_MESSAGE_RETRY       = 0x0108,
			ESGIP_CONFIG_LOCAL_DOMAIN_NAME   = 0x0109,
			ESGIP_CONFIG_CHANNEL_MASK        = 0x010A,
			/// <summary>
			/// When the stored ID is null or empty, the outgoing value becomes eight zero bytes.
			/// </summary>
			ESGIP_CONFIG_EXTENDED_PANID      = 0x010B,
			ESGIP_CONFIG_GATEWAY_MODE        = 0x010C,
			ESGIP_CONFIG_STATUS_REPORT_INTERVAL = 0x010D,
			ESGIP_CONFIG_LINK_STATUS_INTERVAL = 0x010E,
			ESGIP_CONFIG_TIME_BASE_EPOCH = 0x010F,
			ESGIP_CONFIG_RECONNECT_SHORT = 0x0110,
			ESGIP_CONFIG_RECONNECT_ATTEMPTS = 0x0111,
			ESGIP_CONFIG_RECONNECT_LONG = 0x0112,
			ESGIP_CONFIG_RECONNECT_DELTA = 0x0113,
			/// <summary>
			/// An incoming value for this ID is written to GatewayID, while an outgoing value is
			/// taken from NewGatewayId.
			/// </summary>
			ESGIP_CONFIG_GATEWAY_ID = 0x0114,
			ESGIP_CONFIG_ZIGBEE_KEY_ROTATE = 0x0115,
			ESGIP_CONFIG_TLS_OPTIONS = 0x0116,
			/// <summary>
			/// The three certificate and key IDs are only ever sent, with a CRC appended.
			/// MapFromAttributs has no case for them and returns false.
			/// </summary>
			ESGIP_CONFIG_CA_CERT = 0x0117,
			ESGIP_CONFIG_CLIENT_CERT = 0x0118,
			ESGIP_CONFIG_CLIENT_KEY = 0x0119,
		};
		#region Properties
		/// <summary>
		/// This is the value MapToAttributs sends for ESGIP_CONFIG_GATEWAY_ID. No incoming
		/// attribute writes it.
		/// </summary>
		[DataMember (Name="NewGatewayId")]
		public ushort NewGatewayId
		{
			get{return m_NewGatewayId;}
			set{ m_NewGatewayId = value;}
		}

		[DataMember (Name="ServerStaticIP")]
		public uint ServerStaticIP
		{
			get{return m_ServerStaticIp;}
			set{ m_ServerStaticIp = value;}
		}

		[DataMember (Name="ServerPort")]
		public uint ServerPort
		{
			get{return m_ServerPort;}
			set{ m_ServerPort = value;}
		}

		[DataMember (Name="DeviceStaticIP")]
		public uint DeviceStaticIP
		{
			get{return m_DeviceStaticIp;}
			set{ m_DeviceStaticIp = value;}
		}

		[DataMember (Name="DefaultGatewayIP")]
		public uint DefaultGatewayIP
		{
			get{return m_DefaultGatewayIp;}
			set{ m_DefaultGatewayIp = value;}
		}

		[DataMember (Name="SubNetMask")]
		public uint SubNetMask
		{
			get{return m_SubNetMask;}
			set{ m_SubNetMask = value;}
		}

		[DataMember (Name="LocalDNSIP")]
		public uint LocalDNSIP
		{
			get{return m_LocalDnsIp;}
			set{ m_LocalDnsIp = value;}
		}

		[DataMember (Name="MessageAckTimeout")]
		public byte MessageAckTimeout
		{
			get{return m_MessageAckTimeout;}
			set{ m_MessageAckTimeout = value;}
		}

		[DataMember (Name="MessageRetry")]
		public byte MessageRetry
		{
			get{return m_MessageRetry;}
			set{ m_MessageRetry = value;}
		}

		/// <summary>
		/// This property has no DataMember, so the domain name is not written to JSON.
		/// </summary>
		public string LocalDomainName
		{
			get{return m_LocalDomainName;}
			set{ m_LocalDomainName = value;}
		}

		[DataMember (Name="ChannelMask")]
		public uint ChannelMask
		{
			get{return m_ChannelMask;}
			set{ m_ChannelMask = value;}
		}

		/// <summary>
		/// The getter returns the stored array itself, so changing the returned bytes changes this
		/// object's value.
		/// </summary>
		[DataMember (Name="ExtendedPANID")]
		public byte[] ExtendedPANID
		{
			get{return m_ExtendedPanId;}
			set{ m_ExtendedPanId = value;}
		}

		/// <summary>
		/// In JSON this property appears under the name "GatewayType", not "GatewayMode".
		/// </summary>
		[DataMember (Name="GatewayType")]
		public byte GatewayMode
		{
			get{return m_GatewayMode;}
			set{ m_GatewayMode = value;}
		}

		[DataMember (Name="StatusReportInterval")]
		public byte StatusReportInterval
		{
			get{return m_StatusReportInterval;}
			set{ m_StatusReportInterval = value;}
		}

		[DataMember (Name="LinkStatusInterval")]
		public byte LinkStatusInterval
		{
			get{return m_LinkStatusInterval;}
			set{ m_LinkStatusInterval = value;}
		}

		/// <summary>
		/// With EmitDefaultValue=false, an epoch of zero is left out of the JSON. Because the
		/// serializer skips the constructor and Init, JSON without this member deserializes to zero
		/// rather than the technology default.
		/// </summary>
		[DataMember (Name="TimeBaseEpoch",EmitDefaultValue=false)]
		public uint TimeBaseEpoch
		{
			get{return m_TimeBaseEpoch;}
			set{ m_TimeBaseEpoch = value;}
		}

		/// <summary>
		/// Gives a DateTime view of m_TimeBaseEpoch. Any exception from ConvertToDateTime reaches
		/// the caller. Setting it stores whatever ConvertDateTimeToZCL returns.
		/// </summary>
		public DateTime TimeBaseEpochTime
		{
			get
			{
				try
				{
					return Symelor.Wireless.BLayer.WirelessTools.DHSP.ConvertToDateTime(m_TimeBaseEpoch);
				}
				catch(Exception e)
				{
					throw e;
				}
			}
			set
			{
				m_TimeBaseEpoch =  Symelor.Wireless.BLayer.WirelessTools.DHSP.ConvertDateTimeToZCL(value);
			}
		}

		[DataMember (Name="ReconnectShort")]
		public ushort ReconnectShort
		{
			get{return m_ReconnectShort;}
			set{ m_ReconnectShort = value;}
		}

		[DataMember (Name="ReconnectAttempts")]
		public ushort ReconnectAttempts
		{
			get{return m_ReconnectAttempts;}
			set{ m_ReconnectAttempts = value;}
		}

		[DataMember (Name="ReconnectLong")]
		public ushort ReconnectLong
		{
			get{return m_ReconnectLong;}
			set{ m_ReconnectLong = value;}
		}

		[DataMember (Name="ReconnectDelta")]
		public ushort ReconnectDelta
		{
			get{return m_ReconnectDelta;}
			set{ m_ReconnectDelta = value;}
		}

		[DataMember (Name="ZigBeeKeyRotate")]
		public byte ZigBeeKeyRotate
		{
			get{return m_ZigBeeKeyRotate;}
			set{ m_ZigBeeKeyRotate = value;}
		}

		[DataMember (Name="TLSOption")]
		public byte TLSOption
		{
			get{return m_TlsOption;}
			set{ m_TlsOption = value;}
		}

		/// <summary>
		/// MapToAttributs sends the certificate bytes with a CRC32 appended. It skips them when the
		/// array is null or empty.
		/// </summary>
		[DataMember (Name="CACert")]
		public byte[] CACert
		{
			get{return m_CaCert;}
			set{ m_CaCert = value;}
		}
		/// <summary>
		/// The empty default means "nothing to send". After JsonDeserialization the field may be
		/// null instead, which MapToAttributs also treats as nothing to send.
		/// </summary>
		byte[] m_CaCert = new byte[0];

		[DataMember (Name="ClientCert")]
		public byte[] ClientCert
		{
			get{return m_ClientCert;}
			set{ m_ClientCert = value;}
		}
		byte[] m_ClientCert = new byte[0];

		[DataMember (Name="ClientKey")]
		public byte[] ClientKey
		{
			get{return m_ClientKey;}
			set{ m_ClientKey = value;}
		}
		byte[] m_ClientKey = new byte[0];
		/// <summary>
		/// An empty default is replaced by eight zero bytes the first time MapToAttributs maps the
		/// extended PAN ID.
		/// </summary>
		byte[] m_ExtendedPanId = new byte[0];

		/// <summary>
		/// When this is true, MapToAttributs returns false for every ID except
		/// ESGIP_CONFIG_TLS_OPTIONS and ESGIP_CONFIG_CA_CERT. Init resets it to false.
		/// </summary>
		bool _onlyUpdatingCACert = false;
		public bool OnlyUpdatingCACert { get{ return _onlyUpdatingCACert; } set { _onlyUpdatingCACert = value; } }

		#endregion

		/// <summary>
		/// Runs Init after the base constructor, so each new message starts with the epoch default
		/// for its technology and with the CA-only flag off.
		/// </summary>
		public uDHSP_GatewayConfiguration (eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech ):base (eMessageID, eWTech)
		{
			Init (eWTech);
		}

		/// <summary>
		/// Chooses the default time base from the wireless technology: the 1980 epoch for Norravio
		/// and the 2000 epoch otherwise. It also clears the CA-only flag, so a new message maps
		/// every attribute.
		/// </summary>
		protected override void Init(eWirelessTechnology eWTech)
		{
			// Base initialisation runs first, and the epoch and flag below are then set on top of
			// it.
			base.Init (eWTech);
			if (eWirelessTechnology.Norravio == eWTech)
			{
				// 1980-01-01 UTC
				m_TimeBaseEpoch = 315532800;
			}
			else
			{
				// 2000-01-01 UTC
				m_TimeBaseEpoch = 946684800;
			}
			_onlyUpdatingCACert = false;
		}

		/// <summary>
		/// Serialises the runtime type, not just this class, so the DataMembers of a derived type
		/// are included. The serialised bytes are turned into a string with Encoding.Default.
		/// </summary>
		public string JsonSerialization()
		{
			string jsonString = string.Empty;
			try
			{
				using (MemoryStream m = new MemoryStream())
				{
					DataContractJsonSerializer s = new DataContractJsonSerializer(this.GetType());
					s.WriteObject(m, this);
					jsonString = Encoding.Default.GetString(m.ToArray());
				}
			}
			catch(Exception e)
			{
				// Any serializer failure surfaces as a plain Exception, with the original error as
				// its inner exception.
				throw new Exception ("uDHSP_GatewayConfiguration"+":JsonSerialization failed: ", e);
			}
			return jsonString;
		}

		/// <summary>
		/// Builds a new object from JSON without running the constructor or Init, so there is no
		/// technology default. Members absent from the JSON keep zero or null, and
		/// OnlyUpdatingCACert is false.
		/// </summary>
		public static uDHSP_GatewayConfiguration JsonDeserialization(string jsonString)
		{
			uDHSP_GatewayConfiguration obj = null;
			try
			{
				// The buffer holds one byte per character, so this path expects a string whose
				// Encoding.Default form uses one byte per character. Otherwise GetBytes throws and
				// the catch below wraps the error. A null string fails in the same way.
				byte[] buffer = new byte[jsonString.Length];
				Encoding.Default.GetBytes(jsonString, 0, jsonString.Length, buffer, 0);
				using (MemoryStream m = new MemoryStream(buffer))
				{
					DataContractJsonSerializer deserializer = new DataContractJsonSerializer(typeof(uDHSP_GatewayConfiguration));
					obj = (uDHSP_GatewayConfiguration)deserializer.ReadObject(m);
				}
			}
			catch(Exception e)
			{
				throw new Exception ("uDHSP_GatewayConfiguration"+":JsonDeserialization failed: ", e);
			}
			return obj;
		}

		/// <summary>
		/// Reports a single message item to the base class.
		/// </summary>
		protected override int GetMessageItemCT()
		{
			return 1;
		}

		/// <summary>
		/// Parses one incoming attribute. ID 61440 is read into TransactionID, known IDs are read
		/// into their properties, and any other ID returns false. oData must be a byte array in
		/// every handled case. iIndex is not used.
		/// </summary>
		protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
		{
			bool bRc = true;
			try
			{
				// This ID is not a member of the enum, so it is checked before the switch.
				if(61440 == ID)
				{
					// Every numeric case follows this pattern. The boxed current value tells
					// DeSerialize the target type, Marshal.SizeOf of it gives the byte count, and
					// Convert turns the result back into the property's type.
					byte[] bData = (byte[])oData;
					object oclone = TransactionID;
					DeSerialize(ref bData, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oclone);
					TransactionID = Convert.ToUInt32(oclone);
				}
				else
					switch((eGatewayConfigurationAttributes)ID)
					{
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_NAME:
							byte[] bCmd = (byte[])oData;
							// The whole array is decoded as UTF-8, with no terminator or length
							// prefix removed.
							ServerName = System.Text.Encoding.UTF8.GetString(bCmd);
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_STATIC_IP:
							byte[] bIP = (byte[])oData;
							object oclone1 = ServerStaticIP;
							// For example, ServerStaticIP is a uint, so Marshal.SizeOf gives 4 and
							// four bytes of bIP are read.
							DeSerialize(ref bIP, System.Runtime.InteropServices.Marshal.SizeOf(ServerStaticIP), ServerStaticIP.GetType(), ref oclone1);
							ServerStaticIP = Convert.ToUInt32(oclone1);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT:
							byte[] bPort = (byte[])oData;
							object oclone2 = ServerPort;
							DeSerialize(ref bPort, System.Runtime.InteropServices.Marshal.SizeOf(ServerPort), ServerPort.GetType(), ref oclone2);
							ServerPort = Convert.ToUInt32(oclone2);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEVICE_STATIC_IP:
							byte[] bDevStatIp = (byte[])oData;
							object oclone3 = DeviceStaticIP;
							DeSerialize(ref bDevStatIp, System.Runtime.InteropServices.Marshal.SizeOf(DeviceStaticIP), DeviceStaticIP.GetType(), ref oclone3);
							DeviceStaticIP = Convert.ToUInt32(oclone3);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP:
							byte[] bDefGatewayIp = (byte[])oData;
							object oclone4 = DefaultGatewayIP;
							DeSerialize(ref bDefGatewayIp, System.Runtime.InteropServices.Marshal.SizeOf(DefaultGatewayIP), DefaultGatewayIP.GetType(), ref oclone4);
							DefaultGatewayIP = Convert.ToUInt32(oclone4);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK:
							byte[] bmask = (byte[])oData;
							object oclone5 = SubNetMask;
							DeSerialize(ref bmask, System.Runtime.InteropServices.Marshal.SizeOf(SubNetMask), SubNetMask.GetType(), ref oclone5);
							SubNetMask = Convert.ToUInt32(oclone5);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_LOCAL_DNS_IP:
							byte[] bDnsIp = (byte[])oData;
							object oclone6 = LocalDNSIP;
							DeSerialize(ref bDnsIp, System.Runtime.InteropServices.Marshal.SizeOf(LocalDNSIP), LocalDNSIP.GetType(), ref oclone6);
							LocalDNSIP = Convert.ToUInt32(oclone6);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT:
							byte[] bmsgAckTo = (byte[])oData;
							object oclone7 = MessageAckTimeout;
							DeSerialize(ref bmsgAckTo, System.Runtime.InteropServices.Marshal.SizeOf(MessageAckTimeout), MessageAckTimeout.GetType(), ref oclone7);
							// For one-byte properties such as MessageAckTimeout, Marshal.SizeOf
							// gives 1, so a single byte is read.
							MessageAckTimeout = Convert.ToByte(oclone7);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_MESSAGE_RETRY:
							byte[] bmsgRetry = (byte[])oData;
							object oclone8 = MessageRetry;
							DeSerialize(ref bmsgRetry, System.Runtime.InteropServices.Marshal.SizeOf(MessageRetry), MessageRetry.GetType(), ref oclone8);
							MessageRetry = Convert.ToByte(oclone8);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_LOCAL_DOMAIN_NAME:
							byte[] bLocalDomain = (byte[])oData;
							LocalDomainName = System.Text.Encoding.UTF8.GetString(bLocalDomain);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_CHANNEL_MASK:
							byte[] chanmask = (byte[])oData;
							object oclone11 = ChannelMask;
							DeSerialize(ref chanmask, System.Runtime.InteropServices.Marshal.SizeOf(ChannelMask), ChannelMask.GetType(), ref oclone11);
							ChannelMask = Convert.ToUInt32(oclone11);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_EXTENDED_PANID:
							// The received array is stored as it is, with no copy and no length
							// check, so the caller and this object share it.
							ExtendedPANID = (byte[])oData;
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_MODE:
							byte[] gatmod = (byte[])oData;
							object oclone13 = GatewayMode;
							DeSerialize(ref gatmod, System.Runtime.InteropServices.Marshal.SizeOf(GatewayMode), GatewayMode.GetType(), ref oclone13);
							GatewayMode = Convert.ToByte(oclone13);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_STATUS_REPORT_INTERVAL:
							byte[] bsattmod = (byte[])oData;
							object oclone14 = StatusReportInterval;
							DeSerialize(ref bsattmod, System.Runtime.InteropServices.Marshal.SizeOf(StatusReportInterval), StatusReportInterval.GetType(), ref oclone14);
							StatusReportInterval = Convert.ToByte(oclone14);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_LINK_STATUS_INTERVAL:
							byte[] blattmod = (byte[])oData;
							object oclone15 = LinkStatusInterval;
							DeSerialize(ref blattmod, System.Runtime.InteropServices.Marshal.SizeOf(LinkStatusInterval), LinkStatusInterval.GetType(), ref oclone15);
							LinkStatusInterval = Convert.ToByte(oclone15);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_TIME_BASE_EPOCH:
							byte[] basemod = (byte[])oData;
							object oclone16 = TimeBaseEpoch;
							DeSerialize(ref basemod, System.Runtime.InteropServices.Marshal.SizeOf(TimeBaseEpoch), TimeBaseEpoch.GetType(), ref oclone16);
							TimeBaseEpoch = Convert.ToUInt32(oclone16);
							// The epoch is converted to a DateTime and assigned back through
							// TimeBaseEpochTime, whose setter re-stores m_TimeBaseEpoch from
							// ConvertDateTimeToZCL. The final stored value is whatever that round
							// trip yields.
							TimeBaseEpochTime = Symelor.Wireless.BLayer.WirelessTools.DHSP.ConvertToDateTime(TimeBaseEpoch);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_SHORT:
							byte[] rsmod = (byte[])oData;
							object oclone17 = ReconnectShort;
							DeSerialize(ref rsmod, System.Runtime.InteropServices.Marshal.SizeOf(ReconnectShort), ReconnectShort.GetType(), ref oclone17);
							// The reconnect values are ushorts, so Marshal.SizeOf gives 2 and two
							// bytes are read.
							ReconnectShort = Convert.ToUInt16(oclone17);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_ATTEMPTS:
							byte[] ratmod = (byte[])oData;
							object oclone18 = ReconnectAttempts;
							DeSerialize(ref ratmod, System.Runtime.InteropServices.Marshal.SizeOf(ReconnectAttempts), ReconnectAttempts.GetType(), ref oclone18);
							ReconnectAttempts = Convert.ToUInt16(oclone18);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_LONG:
							byte[] rlmod = (byte[])oData;
							object oclone19 = ReconnectLong;
							DeSerialize(ref rlmod, System.Runtime.InteropServices.Marshal.SizeOf(ReconnectLong), ReconnectLong.GetType(), ref oclone19);
							ReconnectLong = Convert.ToUInt16(oclone19);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_DELTA:
							byte[] rdmod = (byte[])oData;
							object oclone20 = ReconnectDelta;
							DeSerialize(ref rdmod, System.Runtime.InteropServices.Marshal.SizeOf(ReconnectDelta), ReconnectDelta.GetType(), ref oclone20);
							ReconnectDelta = Convert.ToUInt16(oclone20);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_ID:
							byte[] gidmod = (byte[])oData;
							object oclone21 = GatewayID;
							DeSerialize(ref gidmod, System.Runtime.InteropServices.Marshal.SizeOf(GatewayID), GatewayID.GetType(), ref oclone21);
							// The incoming gateway ID updates GatewayID, not NewGatewayId.
							GatewayID = Convert.ToUInt16(oclone21);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_ZIGBEE_KEY_ROTATE:
							byte[] zkratemod = (byte[])oData;
							object oclone22 = ZigBeeKeyRotate;
							DeSerialize(ref zkratemod, System.Runtime.InteropServices.Marshal.SizeOf(ZigBeeKeyRotate), ZigBeeKeyRotate.GetType(), ref oclone22);
							ZigBeeKeyRotate = Convert.ToByte(oclone22);
							break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_TLS_OPTIONS:
							byte[] tlsoptmod = (byte[])oData;
							object oclone23 = TLSOption;
							DeSerialize(ref tlsoptmod, System.Runtime.InteropServices.Marshal.SizeOf(TLSOption), TLSOption.GetType(), ref oclone23);
							TLSOption = Convert.ToByte(oclone23);
							break;

						// This case is reached for CA_CERT, CLIENT_CERT, CLIENT_KEY and any value
						// outside the enum.
						default:
							bRc = false;
						break;
					}
			}
			catch(Exception e)
			{
				bRc = false;
				// Failures such as oData not being a byte array are rethrown wrapped. The caller
				// gets an exception, not a false return.
				throw new Exception ("DHSP_GatewayConfiguration"+":MapFromAttributs failed: ", e);
			}
			return bRc;
		}

		/// <summary>
		/// Returns true after filling oData and AType when the attribute should be sent. It returns
		/// false, leaving both unchanged, when the attribute is suppressed, empty or unknown.
		/// iIndex is not used.
		/// </summary>
		protected override bool MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType , UInt16 iIndex)
		{
			bool bRc = true;
			try
			{
				switch((eGatewayConfigurationAttributes)ID)
				{
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_NAME:
						// Strings are sent as UTF-8 bytes. An empty or null value counts as unset,
						// and so does CA-only mode.
						if (!OnlyUpdatingCACert && !string.IsNullOrEmpty(ServerName))
						{
							oData = System.Text.Encoding.UTF8.GetBytes(ServerName);
							AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_STATIC_IP:
						if (!OnlyUpdatingCACert)
						{
							// A zero IP means "not configured", so the attribute is left out
							// rather than sent as 0.0.0.0.
							if (0 != ServerStaticIP)
							{
								oData = ServerStaticIP;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_SERVER_PORT:
						if (!OnlyUpdatingCACert) {
							if (0 != ServerPort) {
								oData = ServerPort;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEVICE_STATIC_IP:
						if (!OnlyUpdatingCACert) {
							if (0 != DeviceStaticIP)
							{
								oData = DeviceStaticIP;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_DEFAULT_GATEWAY_IP:
						if (!OnlyUpdatingCACert)
						{
							if (0 != DefaultGatewayIP)
							{
								oData = DefaultGatewayIP;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_SUBNET_MASK:
						if (!OnlyUpdatingCACert)
						{
							if (0 != SubNetMask)
							{
								oData = SubNetMask;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_LOCAL_DNS_IP:
						if (!OnlyUpdatingCACert) {
							if (0 != LocalDNSIP) {
								oData = LocalDNSIP;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_MESSAGE_ACK_TIMEOUT:
						if (!OnlyUpdatingCACert)
						{
							if (0 != MessageAckTimeout)
							{
								oData = MessageAckTimeout;
								AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_MESSAGE_RETRY:
						if (!OnlyUpdatingCACert)
						{
							if (0 != MessageRetry)
							{
								oData = MessageRetry;
								AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_LOCAL_DOMAIN_NAME:
						if (!OnlyUpdatingCACert && !string.IsNullOrEmpty(LocalDomainName))
						{
							oData = System.Text.Encoding.UTF8.GetBytes(LocalDomainName);
							AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_CHANNEL_MASK:
						if (!OnlyUpdatingCACert) {
							if (0 != ChannelMask) {
								oData = ChannelMask;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_EXTENDED_PANID:
						if (!OnlyUpdatingCACert)
						{
							// A missing extended PAN ID is padded to eight zero bytes instead of
							// being skipped.
							if (null == ExtendedPANID || 0 == ExtendedPANID.Length)
							{
								// This writes back through the property, so the object keeps the
								// eight zero bytes after this call, and a later JsonSerialization
								// includes them.
								ExtendedPANID = new byte[8];
							}
							oData = ExtendedPANID;
							AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
						} else {
							bRc = false;
						}
						break;
					case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_MODE:
						if (!OnlyUpdatingCACert)
						{
							// The gateway mode is always sent outside CA-only mode, zero included,
							// typed as ENUM8.
							oData = GatewayMode;
							AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
						} else {
							bRc = false;
						}
					break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_STATUS_REPORT_INTERVAL:
							if (!OnlyUpdatingCACert)
							{
								oData = StatusReportInterval;
								AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_LINK_STATUS_INTERVAL:
							if (!OnlyUpdatingCACert)
							{
								oData = LinkStatusInterval;
								AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_TIME_BASE_EPOCH:
							if (!OnlyUpdatingCACert)
							{
								// The raw stored epoch is sent, so a default set by Init goes out
								// unless it has been changed.
								oData = TimeBaseEpoch;
								AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_SHORT:
							if (!OnlyUpdatingCACert)
							{
								oData = ReconnectShort;
								AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_ATTEMPTS:
							if (!OnlyUpdatingCACert)
							{
								oData = ReconnectAttempts;
								AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_LONG:
							if (!OnlyUpdatingCACert)
							{
								oData = ReconnectLong;
								AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_RECONNECT_DELTA:
							if (!OnlyUpdatingCACert)
							{
								oData = ReconnectDelta;
								AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_GATEWAY_ID:
							if (!OnlyUpdatingCACert)
							{
								// The outgoing gateway ID comes from NewGatewayId, so setting
								// GatewayID alone does not change what is sent.
								oData = NewGatewayId;
								AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_ZIGBEE_KEY_ROTATE:
							if (!OnlyUpdatingCACert)
							{
								oData = ZigBeeKeyRotate;
								AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_TLS_OPTIONS:
							// There is no flag check here, so the TLS option is sent in every
							// mode, zero included.
							oData = TLSOption;
							AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_CA_CERT:
							// The CA certificate is sent in both modes, but only when it holds at
							// least one byte.
							if (null != m_CaCert && 0 < m_CaCert.Length)
							{
								// The field is passed rather than the property because C# cannot
								// pass a property by ref. The CRC is computed with a starting
								// value of 0.
								byte[] crc = BitConverter.GetBytes(uDHSP.CRCFirmware32.computeCRC32(0, ref m_CaCert)); //Crc inc in the end off buffer
								// For example, a 1200-byte certificate gives a 1204-byte buffer:
								// the certificate at 0..1199 and the four CRC bytes at 1200..1203,
								// in BitConverter's machine byte order.
								byte[] buffer = new byte[m_CaCert.Length + crc.Length];
								System.Buffer.BlockCopy(m_CaCert, 0, buffer, 0, m_CaCert.Length);
								System.Buffer.BlockCopy(crc, 0, buffer, m_CaCert.Length, crc.Length);
								oData = buffer;
								AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
							}
							else
							{
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_CLIENT_CERT:
							if (!OnlyUpdatingCACert)
							{
								if (null != m_ClientCert && 0 < m_ClientCert.Length)
								{
									// The client certificate uses the same certificate-plus-CRC
									// layout, but is skipped in CA-only mode.
									byte[] crc = BitConverter.GetBytes(uDHSP.CRCFirmware32.computeCRC32(0, ref m_ClientCert)); //Crc inc in the end off buffer
									byte[] buffer = new byte[m_ClientCert.Length + crc.Length];
									System.Buffer.BlockCopy(m_ClientCert, 0, buffer, 0, m_ClientCert.Length);
									System.Buffer.BlockCopy(crc, 0, buffer, m_ClientCert.Length, crc.Length);
									oData = buffer;
									AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
								}
								else
								{
									bRc = false;
								}
							} else {
								bRc = false;
							}
						break;
						case eGatewayConfigurationAttributes.ESGIP_CONFIG_CLIENT_KEY:
							if (!OnlyUpdatingCACert)
							{
								if (null != m_ClientKey && 0 < m_ClientKey.Length)
								{
									// The client key uses the same layout and the same CA-only
									// gating as the client certificate.
									byte[] crc = BitConverter.GetBytes(uDHSP.CRCFirmware32.computeCRC32(0, ref m_ClientKey)); //Crc inc in the end off buffer
									byte[] buffer = new byte[m_ClientKey.Length + crc.Length];
									System.Buffer.BlockCopy (m_ClientKey, 0, buffer, 0, m_ClientKey.Length);
									System.Buffer.BlockCopy(crc, 0, buffer, m_ClientKey.Length, crc.Length);
									oData = buffer;
									AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
								}
								else
								{
									bRc = false;
								}
							} else {
								bRc = false;
							}
						break;
						default:
							// IDs outside the enum fall through to here and are never sent.
							bRc = false;
						break;
					}
			}
			catch(Exception e)
			{
				bRc = false;
				// Exceptions from the CRC routine or from conversions are rethrown wrapped, not
				// turned into false.
				throw new Exception ("DHSP_GatewayConfiguration"+":MapToAttributs failed: ", e);
			}
			return bRc;
		}

		/// <summary>
		/// Returns all 26 attribute IDs of this message as an array of enum values.
		/// </summary>
		protected override System.Array ClassAttributeEnumType()
		{
			// The zero-valued instance is only used to get the enum type.
			// typeof(eGatewayConfigurationAttributes) would give the same result.
			eGatewayConfigurationAttributes eEnum = new eGatewayConfigurationAttributes();
			return System.Enum.GetValues(eEnum.GetType());
		}
	}
}
