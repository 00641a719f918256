/*
 * Carries an ESS device database sync message as three attributes: an action, a timestamp and a
 * DBXML file body. It converts each attribute to and from the byte payloads used by the iDHSP base
 * class. MapFromAttributs decodes one attribute ID and its payload into a field. MapToAttributs
 * encodes one field into a payload and sets its attribute type. Both return false for IDs outside
 * the attribute enum and for any exception, which they log. Actions and timestamps are sent as
 * text, so decoding depends on exact label matches and on the current culture's date format.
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
    public class iDHSP_ESSDeviceDBSyncMessage : iDHSP
    {
        #region Enums

        /// <summary>
        /// IDs 0x2010 to 0x2012. ClassAttributeEnumType returns all of them, so adding a member
        /// also requires a case in each Map method.
        /// </summary>
        public enum eESSDeviceSyncMessageAttribute
        {                                                                       // This are the event definitions on the ESS and the attribute they're assigned to
            OSGIP_ESS_DEVICE_DB_SYNC_ACTION                 = (0x2010),         // Bitfield / STRING
            OSGIP_ESS_DEVICE_DB_SYNC_TIMESTAMP              = (0x2011),         // TimeStamp / STRING
            OSGIP_ESS_DEVICE_DB_SYNC_DBXML_FILE             = (0x2012),         // DBXML File / STRING

        }

        /// <summary>
        /// Each member is sent as its StringValue text. That text differs from the member name for
        /// Delete ("Del"), so the label, not the name, must match on both ends.
        /// </summary>
        public enum eSyncMessageAction
        {
            [StringValue("None")]
            None,
            
            [StringValue("Add")]
            Add,

            [StringValue("Update")]
            Update,

            [StringValue("Del")]
            Delete,

            [StringValue("Get")]
            Get,

            [StringValue("FullDBRead")]
            FullDBRead, 						// Reads the Record file from the ESS and send it as DBXML file

            [StringValue("FullDBWrite")]
            FullDBWrite, 						// Writes DBXML file to ESS device and rebuilds record file from it

            [StringValue("FullDBReadAnswer")]
            FullDBReadAnswer,						// Answer to FullDBRead results in a DBXML file

            [StringValue("StaffMsgFullDBWrite")]
            StaffMsgFullDBWrite,						// Writes DBXML file to ESS device and rebuilds record file from it

            [StringValue("StaffMsgFullDBRead")]
            StaffMsgFullDBRead, 						// Reads the Record file from the ESS and send it as DBXML file

            [StringValue("StaffMsgFullDBReadAnswer")]
            StaffMsgFullDBReadAnswer,						// Answer to FullDBRead results in a DBXML file

            [StringValue("StaffMsgUpdate")]
            StaffMsgUpdate,

            [StringValue("StaffAudits")]
            StaffAudits,
        }
        #endregion

        #region Member Variables

        /// <summary>
        /// Defaults to None, the first member, until it is set or decoded.
        /// </summary>
        private eSyncMessageAction m_SyncAction;
        /// <summary>
        /// Holds DateTime.MinValue until it is set or decoded. That value is encoded like any
        /// other.
        /// </summary>
        private DateTime m_TimeStamp;
        /// <summary>
        /// Initialized to String.Empty so that encoding DBXML_FILE works before any file is set.
        /// Assigning null through DBXMLFile makes that encoding throw, and MapToAttributs then logs
        /// and returns false.
        /// </summary>
        private string m_DBXMLFile = String.Empty;

        #endregion

        #region Constructor

        public iDHSP_ESSDeviceDBSyncMessage(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #endregion

        #region Overridden Class Methods

        protected override Array ClassAttributeEnumType()
        {
            // A default instance is created only so its enum type can be passed to Enum.GetValues,
            // which returns the three attribute IDs.
            eESSDeviceSyncMessageAttribute eClassAttributes = new eESSDeviceSyncMessageAttribute();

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
                // not to the sync attribute enum.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)
                {                                                           // Try the TransactionID
                    byte[] baData = (byte[])oData;
                    object oTemp = new object();
                    oTemp = TransactionID;

                    // Reads as many bytes as Marshal.SizeOf reports for the current TransactionID
                    // value, then Convert.ToUInt32 turns the boxed result back into the property's
                    // value.
                    DeSerialize( ref baData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

					bResult = true;
				}
                else
                {
                    // An unknown ID cast to the enum does not throw. It reaches the default case
                    // and returns false, leaving all fields unchanged.
                    eESSDeviceSyncMessageAttribute eAttribute = ( eESSDeviceSyncMessageAttribute )ID;
                
                    switch( eAttribute )
                    {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                        case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_ACTION:
                        {
                            byte[] StringInfo = (byte[])oData;

                            // The bytes are decoded as UTF-8 without trimming, so any padding byte
                            // keeps the text from matching any label, and the action becomes None.
                            String strSyncAction = Encoding.UTF8.GetString(StringInfo);

                            m_SyncAction = TranslateIncomingAction(strSyncAction);

                            bResult = true;
                            break;
                        }

                        case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_TIMESTAMP:
                        {
                            byte[] StringInfo = (byte[])oData;

                            String strTimeStamp = Encoding.UTF8.GetString(StringInfo);

                            // Convert.ToDateTime parses with the current culture. Text written by
                            // a machine with a different date order can parse to a different date,
                            // or can throw FormatException, which the catch turns into false.
                            m_TimeStamp = Convert.ToDateTime(strTimeStamp);

                            bResult = true;
                            break;
                        }

                        case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_DBXML_FILE:
                        {
                            byte[] StringInfo = (byte[])oData;

                            // The body is decoded as UTF-8 and stored whole. It is not checked or
                            // parsed as XML here.
                            m_DBXMLFile = Encoding.UTF8.GetString(StringInfo);

                            bResult = true;
                            break;
                        }

                        default:
                            bResult = false;
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                bResult = false;
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceDBSyncMessage:MapFromAttributs failed: ", e);
            }

            return bResult;
        }

        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bResult = false;

            try
            {
                switch ((eESSDeviceSyncMessageAttribute)ID)
                {                                               // Switch through our attributes and grab whatever it is out of the byte array and put into our member variable
                    case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_ACTION:
                        {
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            // Sends the label text. For example, Delete goes out as the UTF-8
                            // bytes of "Del", and FullDBReadAnswer as "FullDBReadAnswer".
                            oData = Encoding.UTF8.GetBytes(StringEnum.GetStringValue(m_SyncAction));

                            bResult = true;
                            break;
                        }
                    case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_TIMESTAMP:
                        {
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            // DateTime.ToString() with no format uses the current culture. This
                            // mirrors the Convert.ToDateTime call on the decode side, so a round
                            // trip is reliable only when both ends share a culture. The default
                            // format also drops milliseconds.
                            oData = Encoding.UTF8.GetBytes(m_TimeStamp.ToString());

                            bResult = true;
                            break;
                        }
                    case eESSDeviceSyncMessageAttribute.OSGIP_ESS_DEVICE_DB_SYNC_DBXML_FILE:
                        {
                            // The DBXML body is sent as a custom blob rather than an octet string,
                            // unlike the action and timestamp.
                            oData = Encoding.UTF8.GetBytes(m_DBXMLFile);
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
                iDHSP.m_EventLog.LogError("iDHSP_ESSDeviceDBSyncMessage:MapToAttributs failed: ", e);
            }

            return bResult;
        }

        #endregion

        #region Member Properties

        public eSyncMessageAction SyncAction
        {
            get
            {
                return m_SyncAction;
            }

            set
            {
                m_SyncAction = value;
            }
        }

        public DateTime TimeStamp
        {
            get
            {
                return m_TimeStamp;
            }

            set
            {
                m_TimeStamp = value;
            }
        }

        public string DBXMLFile
        {
            get
            {
                return m_DBXMLFile;
            }

            set
            {
                m_DBXMLFile = value;
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Tests each label in turn with an ordinal, case-sensitive comparison. Only an exact match
        /// counts, so "FullDBRead" never matches StaffMsgFullDBRead, although the texts overlap.
        /// Unmatched text, including "None", returns None.
        /// </summary>
        private eSyncMessageAction TranslateIncomingAction( String inAction )
        {
            eSyncMessageAction eResult = eSyncMessageAction.None;
            
            // Delete is matched against its label "Del", so incoming "Delete" gives None.
            if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.Add)))
            {
                eResult = eSyncMessageAction.Add;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.Update)))
            {
                eResult = eSyncMessageAction.Update;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.Delete)))
            {
                eResult = eSyncMessageAction.Delete;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.Get)))
            {
                eResult = eSyncMessageAction.Get;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.FullDBRead)))
            {
                eResult = eSyncMessageAction.FullDBRead;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.FullDBWrite)))
            {
                eResult = eSyncMessageAction.FullDBWrite;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.FullDBReadAnswer)))
            {
                eResult = eSyncMessageAction.FullDBReadAnswer;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.StaffMsgFullDBRead)))
            {
                eResult = eSyncMessageAction.StaffMsgFullDBRead;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.StaffMsgFullDBWrite)))
            {
                eResult = eSyncMessageAction.StaffMsgFullDBWrite;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.StaffMsgFullDBReadAnswer)))
            {
                eResult = eSyncMessageAction.StaffMsgFullDBReadAnswer;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.StaffMsgUpdate)))
            {
                eResult = eSyncMessageAction.StaffMsgUpdate;
            }
            else if (inAction.Equals(StringEnum.GetStringValue(eSyncMessageAction.StaffAudits)))
            {
                eResult = eSyncMessageAction.StaffAudits;
            }

            return( eResult );
        }

        #endregion

    }
}
