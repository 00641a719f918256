/*
 * Carries one firmware-update message: an update action code, a 16-bit encoder version and a
 * firmware data blob with a CRC-32 over it. MapFromAttributs fills the fields from incoming
 * attribute byte buffers, and MapToAttributs turns them back into typed attribute values, one
 * attribute ID per call. The base class iDHSP supplies DeSerialize, TransactionID and the event
 * log. The CRC field is recomputed from the data whenever the data attribute passes through either
 * mapping method, so after such a call it matches the data just mapped. Exceptions in either
 * direction are caught, logged and reported as a false result.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Description of the iDH SP Message iDHSP_FirmwareUpdate
    /// </summary>
    
    [Serializable()]
	public class iDHSP_FirmwareUpdate : iDHSP
	{

        #region Attributes

        /// <summary>
        /// Attribute IDs 0x0A00 to 0x0A02 handled by the two mapping methods; any other ID falls to
        /// their default branches.
        /// </summary>
        public enum iDHSP_FirmwareUpdateAttributes
        {
            OSGIP_FIRMWARE_UPDRADE_UPDATE_ACTION = 0x0A00,
            OSGIP_FIRMWARE_UPDRADE_ENCODER_VERSION = 0x0A01,
            OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA = 0x0A02

        }

        /// <summary>
        /// The numeric values double as the single byte that the action is encoded in.
        /// </summary>
        public enum eUpdateActions
        {
            EncoderFirmwareDowload = 0,
            ESSReaderFirmwareDownload = 1,
            ESSSoftwareUpdate = 2,
            D_LCompleted = 254,
            ClearFirmwareStores = 255
        }
        #endregion



        #region Fields



        /// <summary>
        /// Raw action byte, set by the UpdateActions setter and by MapFromAttributs.
        /// </summary>
        byte m_btUpdateAction;
        ushort m_EncoderVersion;
        byte[] m_FirmwareUpgradeData;
        /// <summary>
        /// CRC-32 with seed 0 over m_FirmwareUpgradeData, refreshed by both mapping methods for the
        /// data attribute.
        /// </summary>
        UInt32 m_FirmwareUpgradeDataCRC32;

        eUpdateActions m_eUpdateActions;

        #endregion


        #region Properties
        public byte btUpdateAction
        {
            get { return m_btUpdateAction; }
        }

        public eUpdateActions UpdateActions
        {

            get { return m_eUpdateActions; }
            // Keeps the byte form in step with the enum: each of the five named actions yields the
            // same number as its enum value, e.g. ClearFirmwareStores yields 255. Any other value,
            // such as (eUpdateActions)3, reaches the default branch and throws.
            set
            {
                m_eUpdateActions = value;
                switch (m_eUpdateActions)
                {
                    case eUpdateActions.EncoderFirmwareDowload:
                        m_btUpdateAction = (byte)0;
                        break;
                    case eUpdateActions.D_LCompleted:
                        m_btUpdateAction = (byte)254;
                        break;
                    case eUpdateActions.ClearFirmwareStores:
                        m_btUpdateAction = (byte)255;
                        break;
                    case eUpdateActions.ESSReaderFirmwareDownload:
                        m_btUpdateAction = (byte)1;
                        break;
                    case eUpdateActions.ESSSoftwareUpdate:
                        m_btUpdateAction = (byte)2;
                        break;
                    
                                               
                    default:
                        throw new Exception("Invalid Update Action");

                }
            }

        }
        public ushort EncoderVersion
        {
            get { return m_EncoderVersion; }
            set { m_EncoderVersion = value; }
        }
        public byte[] FirmwareUpgradeData
        {
            get { return m_FirmwareUpgradeData; }
            set { m_FirmwareUpgradeData = value; }
        }
        /// <summary>
        /// Setting this does not touch the data, and the next mapping of the data attribute
        /// overwrites it with a fresh CRC.
        /// </summary>
        public uint LockFirmwareUpgradeDataCRC32
        {
            get { return m_FirmwareUpgradeDataCRC32; }
            set { m_FirmwareUpgradeDataCRC32 = value; }
        }
        #endregion

        #region Construction


        public iDHSP_FirmwareUpdate(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #endregion


        #region Methods

        /// <summary>
        /// Returns every value of the attribute enum (0x0A00, 0x0A01 and 0x0A02); the
        /// default-constructed instance is used only for its type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            iDHSP_FirmwareUpdateAttributes sAttrib = new iDHSP_FirmwareUpdateAttributes();
            return Enum.GetValues(sAttrib.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// One item per message, so the mapping methods never consult iIndex.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return (1);
        }

        /// <summary>
        /// oData must be the raw byte[] for the attribute; any other type makes the cast throw,
        /// which is logged and returned as false. IDs that match no case return false without
        /// logging.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool result = false;

            try
            {

                // The shared message attribute carries the transaction ID, read as many bytes as
                // Marshal.SizeOf gives for the TransactionID value's type.
                if (OSGIP_MESSAGE_ATTRIBUTE_ID == ID)
                {
                    byte[] oMessageTypeStream = (byte[])oData;
                    object oTemp = this.TransactionID;

                    DeSerialize(ref oMessageTypeStream, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTemp);
                    this.TransactionID = Convert.ToUInt32(oTemp);
                    result = true;

                }
                else
                {
                    switch ((iDHSP_FirmwareUpdateAttributes)ID)
                    {
                        case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPDRADE_UPDATE_ACTION:

                            byte[] btUpdateAction = (byte[])oData;
                            object oTemp = (byte)0;

                            // Decodes one byte, since Marshal.SizeOf(byte) is 1, into the raw
                            // action byte.
                            DeSerialize(ref btUpdateAction, Marshal.SizeOf(this.btUpdateAction), this.btUpdateAction.GetType(), ref oTemp);
                            this.m_btUpdateAction = Convert.ToByte(oTemp);
                            result = true;
                     
                            break;

                        case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPDRADE_ENCODER_VERSION:
                            byte[] btEncoderVersion = (byte[])oData;
                            object oTemp2 = this.EncoderVersion;

                            // Decodes two bytes, the size of a ushort, into EncoderVersion.
                            DeSerialize(ref btEncoderVersion, Marshal.SizeOf(this.EncoderVersion), this.EncoderVersion.GetType(), ref oTemp2);
                            this.EncoderVersion = Convert.ToUInt16(oTemp2);
                            result = true;
                            
                            break;

                         case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA:
                            byte[] btFirmwareData = (byte[])oData;
                            // Copies the buffer so the stored firmware does not share the caller's
                            // array, and the CRC is then taken over this copy.
                            m_FirmwareUpgradeData = new byte[btFirmwareData.Length];
                            btFirmwareData.CopyTo(m_FirmwareUpgradeData, 0);
                            //compute crc32
                            m_FirmwareUpgradeDataCRC32 = iDHSP.CRCFirmware32.computeCRC32(0, ref m_FirmwareUpgradeData);
                            result = true;
                            break;                     
                        
                        default:
                            break;
                    }
                }

            }
            catch (Exception ex)
            {
                result = false;
                m_EventLog.LogError("iDHSP_FirmwareUpdate:MapFromAttributs failed: ",ex);
            }

            return result;

        }		
         
		protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
		{
            bool result = false;
		
			try
			{		
			          
                
				switch ((iDHSP_FirmwareUpdateAttributes)ID)
				{
					case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPDRADE_UPDATE_ACTION:
                        AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        // Sent as an 8-bit enum holding the action's numeric value, e.g.
                        // D_LCompleted goes out as 254.
                        byte AType0 = (byte)Convert.ToInt16(this.m_eUpdateActions);
                        oData = AType0;
                        result = true;
						break;
								
					case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPDRADE_ENCODER_VERSION:
						AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
						oData = this.EncoderVersion;
						result = true;
						break;                
					
                    
                    // field used for firmware download transaction
                    case iDHSP_FirmwareUpdateAttributes.OSGIP_FIRMWARE_UPGRADE_FIRMWARE_DATA:
						// The stored array itself is handed out, not a copy. The CRC is recomputed
						// after oData is set, so LockFirmwareUpgradeDataCRC32 then matches the
						// data just mapped.
						oData = this.FirmwareUpgradeData;
						AType = eAttributeTypes.EPLEX_CUSTOM_BLOB_ATTRIBUTE_TYPE;
                        result = true; 
                        //compute crc32
                        m_FirmwareUpgradeDataCRC32 = iDHSP.CRCFirmware32.computeCRC32(0, ref m_FirmwareUpgradeData);
                        break;

                            
					default:
                        result = false;
						break;
				}

			}
			catch (Exception ex)
			{
				result = false;
                m_EventLog.LogError("iDHSP_FirmwareUpdate:MapToAttributs failed: ",ex);
			}

			return result;			        
		}

        #endregion


    }
}
