/*
 * Carries an ESS device configuration message as two attributes, a message type and a raw data
 * string, and converts them to and from byte payloads for the iDHSP base class. MapFromAttributs
 * decodes one attribute ID and its payload into a field. MapToAttributs encodes one field into a
 * payload and sets its attribute type. Both methods return false for IDs they do not handle and
 * for any exception, which they log. The message type travels as its StringValue label in UTF-8,
 * so both ends must use the same labels.
 */
using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
using System.Text;
using System.Globalization;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// ESS DHSP Reply to Client
    /// </summary>
    [Serializable]
    public class iDHSP_ESSDeviceConfiguration : iDHSP
    {
        #region Enums

        /// <summary>
        /// ClassAttributeEnumType returns every member of this enum, so adding a member adds its ID
        /// to that list, and each Map method then needs a matching case for it.
        /// </summary>
        public enum eESSDeviceConfiguration
        {                                                           // This are the event definitions on the ESS and the attribute they're assigned to
            OSGIP_ESS_DEVICE_CONF_MESSAGE_TYPE          = (0x2000), // Event type / STRING
            OSGIP_ESS_DEVICE_CONF_RAW_DATA              = (0x2001), // Raw data / STRING
        }

        /// <summary>
        /// The StringValue text of each member is what goes on the wire. None is also the result
        /// for any incoming text that matches no label.
        /// </summary>
        public enum eConfigMessageTypes
        {
            [StringValue("None")]
            None,
            
            [StringValue("Base")]
            BaseMessage,

            [StringValue("Full")]
            FullMessage,

            [StringValue("Security")]
            SecurityMessage
        }
        #endregion

        #region Member Variables

        private eConfigMessageTypes m_MessageType;
        /// <summary>
        /// This field starts as null. Encoding RAW_DATA before RawData is set makes GetBytes throw,
        /// which MapToAttributs logs and reports as false.
        /// </summary>
        private string m_RawData;

        #endregion

        #region Constructor

        public iDHSP_ESSDeviceConfiguration(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #endregion

        #region Overridden Class Methods

        protected override Array ClassAttributeEnumType()
        {
            // A default instance is created only so its enum type can be passed to Enum.GetValues.
            eESSDeviceConfiguration eClassAttributes = new eESSDeviceConfiguration();

            return (Enum.GetValues(eClassAttributes.GetType()));
        }

        #endregion

        #region Overridden iDHSP Base Implementations

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// The count is fixed at one, and neither Map method reads iIndex.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return (1);
        }

        protected override bool MapFromAttributs( UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bResult = false;

            try
            {
                // The transaction ID is tested before the enum cast because its ID comes from
                // eAttributeTypes, not from this class's attribute enum.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {                                                           // Try the TransactionID
                    byte[] baData = (byte[])oData;
                    object oTemp = new object();
                    oTemp = TransactionID;

                    // Reads Marshal.SizeOf(TransactionID) bytes from the payload, which is the
                    // size of the current value's type, into oTemp. Convert.ToUInt32 then turns
                    // the boxed result back into the property's value.
                    DeSerialize( ref baData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

					bResult = true;
				}
                else
                {
                    // Casting an unknown ID to the enum does not throw. The value simply reaches
                    // the default case, and the method returns false.
                    eESSDeviceConfiguration eAttribute = ( eESSDeviceConfiguration )ID;
                
                    switch (eAttribute)
                    {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                        case eESSDeviceConfiguration.OSGIP_ESS_DEVICE_CONF_MESSAGE_TYPE:
                        {
                            byte[] StringInfo = (byte[])oData;

                            // The bytes are decoded as UTF-8 without trimming. A trailing null
                            // byte or space therefore keeps the text from matching any label, and
                            // the result becomes None.
                            String strMessageType = Encoding.UTF8.GetString(StringInfo);

                            m_MessageType = TranslateIncomingMessage(strMessageType);

                            bResult = true;
                            break;
                        }

                        case eESSDeviceConfiguration.OSGIP_ESS_DEVICE_CONF_RAW_DATA:
                        {
                            byte[] StringInfo = (byte[])oData;

                            m_RawData = Encoding.UTF8.GetString(StringInfo);

                            bResult = true;
                            break;
                        }

                        default:
                            bResult = false;  // no match, then it's a special clientclass attribute that may be used for internally communication between FTP and data handling module
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                bResult = false;
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceConfiguration:MapFromAttributs failed: ", e);
            }

            return bResult;

        }

        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bResult = false;

            try
            {
                switch ((eESSDeviceConfiguration)ID)
                {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                    case eESSDeviceConfiguration.OSGIP_ESS_DEVICE_CONF_MESSAGE_TYPE:
                        {
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            // Sends the label, not the enum number. For example, FullMessage goes
                            // out as the three UTF-8 bytes of "Full".
                            oData = Encoding.UTF8.GetBytes(StringEnum.GetStringValue(m_MessageType));

                            bResult = true;
                            break;
                        }
                    case eESSDeviceConfiguration.OSGIP_ESS_DEVICE_CONF_RAW_DATA:
                        {
                                                                                            // Blobs are special, custom blobs, see section 3.3.3 "Data types for Messages and Attributes"
                            AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;       // of the iDHSP protocol "EventsToEHSPDevice Rev4_33.pdf"
                            oData = Encoding.UTF8.GetBytes(m_RawData);

                            bResult = true;
                            break;
                        }

                    default:
                        bResult = false;  // no match, then it's a special clientclass attribute that may be used for internally communication between FTP and data handling module
                        break;
                }
            }
            catch (Exception e)
            {
                bResult = false;
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceConfiguration:MapToAttributs failed: ", e);
            }

            return bResult;
        }

        #endregion

        #region Member Properties

        public eConfigMessageTypes MessageType
        {
            get
            {
                return m_MessageType;
            }

            set
            {
                m_MessageType = value;
            }
        }

        public string RawData
        {
            get
            {
                return m_RawData;
            }

            set
            {
                m_RawData = value;
            }
        }

        #endregion

        #region Private Members

        /// <summary>
        /// Compares the text against the StringValue of each member with an ordinal, case-sensitive
        /// match. "full" gives None because of its case. "None" also gives None, because the method
        /// falls back to None rather than matching that label.
        /// </summary>
        private eConfigMessageTypes TranslateIncomingMessage(String inMesgType)
        {
            eConfigMessageTypes eResult = eConfigMessageTypes.None;
            
            if (inMesgType.Equals(StringEnum.GetStringValue(eConfigMessageTypes.BaseMessage)))
            {
                eResult = eConfigMessageTypes.BaseMessage;
            }
            else if (inMesgType.Equals(StringEnum.GetStringValue(eConfigMessageTypes.FullMessage)))
            {
                eResult = eConfigMessageTypes.FullMessage;
            }
            else if (inMesgType.Equals(StringEnum.GetStringValue(eConfigMessageTypes.SecurityMessage)))
            {
                eResult = eConfigMessageTypes.SecurityMessage;
            }

            return (eResult);
        }

        #endregion

    }
}
