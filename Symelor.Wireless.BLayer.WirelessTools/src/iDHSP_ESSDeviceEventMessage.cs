/*
 * Carries an ESS device event message as two attributes, an event type and a raw data string, and
 * converts them to and from the byte payloads used by the iDHSP base class. MapFromAttributs
 * decodes one attribute ID and its payload into a field. MapToAttributs encodes one field into a
 * payload and sets its attribute type. Both return false for unhandled IDs and for any exception,
 * which they log. The event type travels as its StringValue label in UTF-8, and an unknown label
 * decodes to None.
 */
using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
using System.Text;
using System.Globalization;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// ESS DHSP event
    /// </summary>
    [Serializable]
    public class iDHSP_ESSDeviceEventMessage : iDHSP
    {
        #region Enums

        /// <summary>
        /// IDs 0x2020 and 0x2021. Adding a member puts its ID into the list that
        /// ClassAttributeEnumType returns, and each Map method then needs a case for it.
        /// </summary>
        public enum ESSDeviceEventsAttribute
        {                                                           // This are the event definitions on the ESS and the attribute they're assigned to
            OSGIP_ESS_DEVICE_EVENT_TYPE		    = (0x2020),		    // Event type / STRING
            OSGIP_ESS_DEVICE_RAW_DATA		    = (0x2021),		    // Raw data / STRING

        }

        /// <summary>
        /// The StringValue text of each member is what goes on the wire. None is also the fallback
        /// for any incoming text that matches no label.
        /// </summary>
        public enum eEventType
        {
            [StringValue("None")]
            None,
            
            [StringValue("TA")]
            TA,

            [StringValue("Paging")]
            Paging,

            [StringValue("Guests")]
            Guests
        }

        #endregion

        #region Member Variables

        private eEventType m_EventType;
        /// <summary>
        /// Initialized to String.Empty so that encoding RAW_DATA before any data is set gives an
        /// empty payload instead of an exception.
        /// </summary>
        private string m_RawData = String.Empty;

        #endregion

        #region Constructor

        public iDHSP_ESSDeviceEventMessage(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #endregion

        #region Overridden Class Methods

        protected override Array ClassAttributeEnumType()
        {
            // A default instance is created only so its enum type can be passed to Enum.GetValues.
            ESSDeviceEventsAttribute eClassAttributes = new ESSDeviceEventsAttribute();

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
                // The transaction ID is tested first because its ID belongs to eAttributeTypes,
                // not to ESSDeviceEventsAttribute.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {                                                           // Try the TransactionID
                    byte[] baData = (byte[])oData;
                    object oTemp = new object();
                    oTemp = TransactionID;

                    // Reads Marshal.SizeOf(TransactionID) bytes into oTemp, then Convert.ToUInt32
                    // turns the boxed result back into the property's value.
                    DeSerialize( ref baData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

					bResult = true;
				}
                else
                {
                    // Casting an unknown ID to the enum does not throw. The value reaches the
                    // default case, which returns false and leaves the fields unchanged.
                    ESSDeviceEventsAttribute eAttribute = ( ESSDeviceEventsAttribute )ID;
                
                    switch (eAttribute)
                    {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                        case ESSDeviceEventsAttribute.OSGIP_ESS_DEVICE_EVENT_TYPE:
                        {
                            byte[] StringInfo = (byte[])oData;

                            // The bytes are decoded as UTF-8 without trimming, so a trailing null
                            // byte or space keeps the text from matching any label, and the event
                            // type becomes None.
                            String strEventType = Encoding.UTF8.GetString(StringInfo);

                            m_EventType = TranslateIncomingEvent(strEventType);

                            bResult = true;
                            break;
                        }

                        case ESSDeviceEventsAttribute.OSGIP_ESS_DEVICE_RAW_DATA:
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
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceEventMessage:MapFromAttributs failed: ", e);
            }

            return bResult;

        }

        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bResult = false;

            try
            {
                switch ((ESSDeviceEventsAttribute)ID)
                {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                    case ESSDeviceEventsAttribute.OSGIP_ESS_DEVICE_EVENT_TYPE:
                        {
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            // Sends the label text. For example, Paging goes out as the UTF-8
                            // bytes of "Paging", and None as "None".
                            oData = Encoding.UTF8.GetBytes(StringEnum.GetStringValue(m_EventType));

                            bResult = true;
                            break;
                        }
                    case ESSDeviceEventsAttribute.OSGIP_ESS_DEVICE_RAW_DATA:
                        {
                            // The raw data goes out as a custom blob, while the event type goes
                            // out as an octet string.
                            oData = Encoding.UTF8.GetBytes(m_RawData);
                                                                                            // Blobs are special, custom blobs, see section 3.3.3 "Data types for Messages and Attributes"
                            AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;       // of the iDHSP protocol "EventsToEHSPDevice Rev4_33.pdf"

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
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceEventMessage:MapToAttributs failed: ", e);
            }

            return bResult;
        }

        #endregion

        #region Member Properties

        public eEventType EventType
        {
            get
            {
                return m_EventType;
            }

            set
            {
                m_EventType = value;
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

        #region Private Methods

        /// <summary>
        /// Compares the text against each member's StringValue with an ordinal, case-sensitive
        /// match. "ta" and "None" both return None, the first because of its case and the second
        /// through the fallback.
        /// </summary>
        private eEventType TranslateIncomingEvent(String inEvent)
        {
            eEventType eResult = eEventType.None;
            
            if (inEvent.Equals(StringEnum.GetStringValue(eEventType.TA)))
            {
                eResult = eEventType.TA;
            }
            else if (inEvent.Equals(StringEnum.GetStringValue(eEventType.Paging)))
            {
                eResult = eEventType.Paging;
            }
            else if (inEvent.Equals(StringEnum.GetStringValue(eEventType.Guests)))
            {
                eResult = eEventType.Guests;
            }

            return( eResult );
        }

        #endregion

    }
}
