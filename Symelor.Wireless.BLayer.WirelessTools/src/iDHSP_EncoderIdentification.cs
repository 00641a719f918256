/*
 * Holds an encoder's identification data and converts each item to and from a numbered attribute.
 * The items are its version, build date, label, config state, server name and five uint address
 * fields. MapFromAttributs takes an attribute ID and its raw bytes and fills the matching field:
 * numbers go through the base DeSerialize using the field's marshalled size, strings are decoded
 * as UTF-8, and the build date is read as a uint and passed to BuildTimestamp. MapToAttributs goes
 * the other way, returning the value and its attribute type for an ID; server and network items
 * are returned only when CurProductType is IPEncoder. Both methods return false for an unknown ID
 * or on an exception, which is logged and not rethrown.
 */
using System;
using System.Xml.Schema;
using System.Xml.Serialization;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class iDHSP_EncoderIdentification : iDHSP
    {
        #region Enums

        /// <summary>
        /// The first ID is 0x0200 and the rest follow in order, so OSGIP_ENCODER_ID_BUILD_DATE is
        /// 0x0201 and OSGIP_DEVICE_DEVICE_NET_MASK is 0x0209. Both mapping methods switch on these
        /// values, so inserting or reordering members shifts every later ID.
        /// </summary>
        public enum eEncoderIdentificationAttributes
        {
            OSGIP_ENCODER_ID_VERSION = 0x0200,
            OSGIP_ENCODER_ID_BUILD_DATE,
            OSGIP_ESS_DEVICE_LABEL,
            OSGIP_ESS_DEVICE_CONFIG_STATE,
            OSGIP_DEVICE_SERVER_NAME,
            OSGIP_DEVICE_SERVER_IP,
            OSGIP_DEVICE_DEVICE_IP,
            OSGIP_DEVICE_LOCAL_DNS_IP,
            OSGIP_DEVICE_NETWORK_GATEWAY_IP,
            OSGIP_DEVICE_DEVICE_NET_MASK
        }

        #endregion
        #region Members

        /// <summary>
        /// These fields are public and also wrapped by the properties below. MapFromAttributs
        /// writes the version and build date through the properties and the other items directly,
        /// with the same effect.
        /// </summary>
        public ushort m_EncoderVersion;
        public DateTime m_BuildDate;
        /// <summary>
        /// Init leaves the string fields null. If MapToAttributs is called for one of them while it
        /// is null, Encoding.UTF8.GetBytes throws. The catch then logs the error and the attribute
        /// is reported as not mapped.
        /// </summary>
        public string m_Label;
        public string m_ConfigState;
        public string m_ServerName;
        /// <summary>
        /// For ServerIP, LocalDNSIP, NetworkGatewayIP and DeviceNetMask, MapToAttributs treats zero
        /// as "not set" and skips the attribute. DeviceIP is sent even when zero.
        /// </summary>
        public uint m_ServerIP;
        public uint m_DeviceIP;
        public uint m_LocalDNSIP;
        public uint m_NetworkGatewayIP;
        public uint m_DeviceNetMask;

        #endregion
        #region Execptions + Eventhanlder
        #endregion
        #region Konstruktor und Init

        public iDHSP_EncoderIdentification(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            // Init runs after the base constructor, so the base has already stored the message
            // class when this state is reset.
            Init();
        }

        protected override void Init()
        {
            // The base Init runs first, so its state is reset before this class sets its own
            // defaults.
            base.Init();

            m_EncoderVersion = 0x0;
            // BuildDate holds the time of construction until an OSGIP_ENCODER_ID_BUILD_DATE
            // attribute overwrites it.
            m_BuildDate = DateTime.Now;
        }

        #endregion
        #region Event-Methoden

        #endregion
        #region Functions

        /// <summary>
        /// Returns all ten values of eEncoderIdentificationAttributes. The Dummy variable serves
        /// only to obtain the enum's Type.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            eEncoderIdentificationAttributes Dummy = eEncoderIdentificationAttributes.OSGIP_ENCODER_ID_VERSION;
            return System.Enum.GetValues(Dummy.GetType());
        }

        /// <summary>
        /// Reports a single message item. Neither mapping method reads its iIndex argument.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 0x01;
        }

        /// <summary>
        /// Expects oData to be a byte array. Any other type makes the cast throw, and the catch
        /// turns that into a false result.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bRet = false;
            uint uiDummy = 0;

            try
            {
                // The transaction ID belongs to the base attribute set rather than this enum, so
                // it is checked before the switch.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {
                    byte[] BytesData = (byte[])oData;
                    object obj = TransactionID;
                    // The size passed is the marshalled size of the current value: 4 bytes for the
                    // uint transaction ID, 2 for the ushort version. Seeding obj with the current
                    // value gives DeSerialize the boxed type to produce.
                    DeSerialize(ref BytesData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref obj);
                    TransactionID = Convert.ToUInt32(obj);
                    bRet = true;
                }
                else switch (ID)
                {
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ENCODER_ID_VERSION:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = EncoderVersion;
                            DeSerialize(ref BytesData, Marshal.SizeOf(EncoderVersion), EncoderVersion.GetType(), ref obj);
                            EncoderVersion = Convert.ToUInt16(obj);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ENCODER_ID_BUILD_DATE:
                        {
                            byte[] BytesData = (byte[])oData;
                            // The build date arrives as a 32-bit uint. uiDummy supplies only the
                            // size (4) and the type; the DateTime comes from BuildTimestamp.
                            object obj = uiDummy;
                            DeSerialize(ref BytesData, Marshal.SizeOf(uiDummy), uiDummy.GetType(), ref obj);
                            BuildDate = BuildTimestamp(Convert.ToUInt32(obj));
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ESS_DEVICE_LABEL:
                        {
                            byte[] BytesData = (byte[])oData;
                            // The whole byte array is decoded, with no length prefix or terminator
                            // removed, so any trailing zero bytes in the payload remain as
                            // characters in the string.
                            m_Label = System.Text.Encoding.UTF8.GetString(BytesData);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ESS_DEVICE_CONFIG_STATE:
                        {
                            byte[] BytesData = (byte[])oData;
                            m_ConfigState = System.Text.Encoding.UTF8.GetString(BytesData);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_SERVER_NAME:
                        {
                            byte[] BytesData = (byte[])oData;
                            m_ServerName = System.Text.Encoding.UTF8.GetString(BytesData);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_SERVER_IP:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = m_ServerIP;
                            // The server IP and the other address fields are read as 4-byte uints.
                            // How their bytes are ordered is decided by DeSerialize.
                            DeSerialize(ref BytesData, Marshal.SizeOf(m_ServerIP), m_ServerIP.GetType(), ref obj);
                            m_ServerIP = Convert.ToUInt32(obj);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_DEVICE_IP:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = m_DeviceIP;
                            DeSerialize(ref BytesData, Marshal.SizeOf(m_DeviceIP), m_DeviceIP.GetType(), ref obj);
                            m_DeviceIP = Convert.ToUInt32(obj);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_LOCAL_DNS_IP:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = m_LocalDNSIP;
                            DeSerialize(ref BytesData, Marshal.SizeOf(m_LocalDNSIP), m_LocalDNSIP.GetType(), ref obj);
                            m_LocalDNSIP = Convert.ToUInt32(obj);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_NETWORK_GATEWAY_IP:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = m_NetworkGatewayIP;
                            DeSerialize(ref BytesData, Marshal.SizeOf(m_NetworkGatewayIP), m_NetworkGatewayIP.GetType(), ref obj);
                            m_NetworkGatewayIP = Convert.ToUInt32(obj);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_DEVICE_NET_MASK:
                        {
                            byte[] BytesData = (byte[])oData;
                            object obj = m_DeviceNetMask;
                            DeSerialize(ref BytesData, Marshal.SizeOf(m_DeviceNetMask), m_DeviceNetMask.GetType(), ref obj);
                            m_DeviceNetMask = Convert.ToUInt32(obj);
                            bRet = true;
                            break;
                        }
                    // An unrecognised ID returns false without logging, unlike the exception path
                    // below.
                    default:
                        {
                            bRet = false;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                bRet = false;
                // Any failure, such as a wrong data type or an error inside DeSerialize, is logged
                // and reported as false instead of propagating to the caller.
                m_EventLog.LogError("iDHSP_EncoderIdentification:MapFromAttributs failed: ", ex);
            }

            return bRet;
        }

        /// <summary>
        /// oData and AType are assigned only in a branch that returns true. When the method returns
        /// false, the caller's values are normally left as they were.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bRet = false;

            try
            {
                switch (ID)
                {
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ENCODER_ID_VERSION:
                        {
                            oData = EncoderVersion;
                            // The ushort version is sent as a 16-bit unsigned attribute, matching
                            // the 2-byte size read in MapFromAttributs.
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ENCODER_ID_BUILD_DATE:
                        {
                            // The stored DateTime goes back through the DateTime overload of
                            // BuildTimestamp and is sent as a 32-bit unsigned value. This mirrors
                            // the uint read in MapFromAttributs.
                            oData = BuildTimestamp(BuildDate);
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ESS_DEVICE_LABEL:
                        {
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                            // Label and config state are sent as UTF-8 character-string attributes
                            // regardless of product type.
                            oData = System.Text.Encoding.UTF8.GetBytes(m_Label);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_ESS_DEVICE_CONFIG_STATE:
                        {
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                            oData = System.Text.Encoding.UTF8.GetBytes(m_ConfigState);
                            bRet = true;
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_SERVER_NAME:
                        {
                            // Server and network items are produced only for the IPEncoder product
                            // type. For any other type the method returns false and the attribute
                            // is left out.
                            if (CurProductType.Equals(eProductTypwe.IPEncoder))
                            {
                                AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                                oData = System.Text.Encoding.UTF8.GetBytes(m_ServerName);
                                bRet = true;
                            }
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_SERVER_IP:
                        {
                            // Zero counts as not configured. For example, an IPEncoder with
                            // m_ServerIP = 0 returns false here, and the server IP is not sent.
                            if (CurProductType.Equals(eProductTypwe.IPEncoder) && m_ServerIP != 0)
                            {
                                oData = m_ServerIP;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                bRet = true;
                            }
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_DEVICE_IP:
                        {
                            // The device IP is the only address returned without a zero check, so
                            // an IPEncoder always sends it.
                            if (CurProductType.Equals(eProductTypwe.IPEncoder))
                            {
                                oData = m_DeviceIP;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                bRet = true;
                            }
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_LOCAL_DNS_IP:
                        {
                            if (CurProductType.Equals(eProductTypwe.IPEncoder) && m_LocalDNSIP != 0)
                            {
                                oData = m_LocalDNSIP;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                bRet = true;
                            }
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_NETWORK_GATEWAY_IP:
                        {
                            if (CurProductType.Equals(eProductTypwe.IPEncoder) && m_NetworkGatewayIP != 0)
                            {
                                oData = m_NetworkGatewayIP;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                bRet = true;
                            }
                            break;
                        }
                    case (ushort)eEncoderIdentificationAttributes.OSGIP_DEVICE_DEVICE_NET_MASK:
                        {
                            if (CurProductType.Equals(eProductTypwe.IPEncoder) && m_DeviceNetMask != 0)
                            {
                                oData = m_DeviceNetMask;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                bRet = true;
                            }
                            break;
                        }
                    default:
                        {
                            bRet = false;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                bRet = false;
                m_EventLog.LogError("iDHSP_EncoderIdentification:MapToAttributs failed: ", ex);
            }

            return bRet;
        }

        #endregion
        #region Methoden

        #endregion
        #region Properties

        public ushort EncoderVersion
        {
            get { return m_EncoderVersion; }
            set { m_EncoderVersion = value; }
        }

        /// <summary>
        /// Renders the version in hex and splits it at the first '0' digit, reading the part after
        /// that zero as a hex number in decimal. For example, 0x0105 becomes "105", then "1.5", and
        /// 0x010A becomes "1.10". If the string has no zero, or its only zero is last, it is
        /// returned unchanged: 0x0123 gives "123" and 0x0110 gives "110". A version of zero gives
        /// "0".
        /// </summary>
        public string EncoderVersionStr
        {
            get
            {
                string sReturnValue = EncoderVersion.ToString("X");
                int iDotPos = sReturnValue.IndexOf("0", 0);
                if (iDotPos < 0 || iDotPos == sReturnValue.Length - 1)
                    return sReturnValue;
                return sReturnValue.Substring(0, iDotPos) + "." + Convert.ToInt32(sReturnValue.Substring(iDotPos + 1), 16).ToString();
            }
            private set { EncoderVersionStr = value; }
        }

        /// <summary>
        /// Set by MapFromAttributs from the uint timestamp; MapToAttributs converts it back through
        /// BuildTimestamp when the attribute is sent.
        /// </summary>
        public DateTime BuildDate
        {
            get { return m_BuildDate; }
            set { m_BuildDate = value; }
        }

        public string Label
        {
            get { return m_Label; }
            set { m_Label = value; }
        }

        public string ConfigState
        {
            get { return m_ConfigState; }
            set { m_ConfigState = value; }
        }

        public string ServerName
        {
            get { return m_ServerName; }
            set { m_ServerName = value; }
        }

        public uint ServerIP
        {
            get { return m_ServerIP; }
            set { m_ServerIP = value; }
        }

        public uint DeviceIP
        {
            get { return m_DeviceIP; }
            set { m_DeviceIP = value; }
        }

        public uint LocalDNSIP
        {
            get { return m_LocalDNSIP; }
            set { m_LocalDNSIP = value; }
        }

        public uint NetworkGatewayIP
        {
            get { return m_NetworkGatewayIP; }
            set { m_NetworkGatewayIP = value; }
        }

        public uint DeviceNetMask
        {
            get { return m_DeviceNetMask; }
            set { m_DeviceNetMask = value; }
        }

        #endregion
    }
}
