/*
 * Carries encoder control commands and card-status reports as attributes, in both directions.
 * MapFromAttributs parses each inbound attribute into a field and usually raises a matching flag.
 * MapToAttributs emits an attribute only while its flag is set, so callers choose which commands
 * go out by setting properties before mapping. The four card-status attributes (detected, type,
 * UID, is-plus) are parsed only inbound. A single time flag drives the outbound time attributes,
 * and SupportESSDeviceTimeSet decides whether that means local time alone or UTC time plus offset.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class iDHSP_MiscellaneousControl : iDHSP
    {
        /// <summary>
        /// The IDs run 0x1000 to 0x100C, and Enum.GetValues lists them in ascending numeric order.
        /// </summary>
        public enum eMiscellaneousControlAttributes { OSGIP_MISC_CONTROL_ENCODER_RESET = 0x1000, OSGIP_MISC_CONTROL_REQUEST_IDENTIFY = 0x1001, OSGIP_MISC_CONTROL_TIME_REQUEST = 0x1002, OSGIP_MISC_CONTROL_TIME_SET = 0x1003, OSGIP_MISC_CONTROL_ERASE_CARD = 0x1004, OSGIP_MISC_CONTROL_SET_DETECT_CARD_PRESENCE = 0x1005, OSGIP_MISC_CONTROL_SET_DETECT_CARD_REMOVED = 0x1006, OSGIP_MISC_CONTROL_CARD_DETECTED = 0x1007, OSGIP_MISC_CONTROL_UTC_TIME_SET = 0x1008, OSGIP_MISC_CONTROL_UTC_OFFSET = 0x1009, OSGIP_MISC_CONTROL_CARD_TYPE = 0x100A, OSGIP_MISC_CONTROL_CARD_UID = 0x100B, OSGIP_MISC_CONTROL_CARD_ISPLUS = 0x100C }

        private bool m_ResetEncoder;
        /// <summary>
        /// These two constants are the fixed 32-bit payloads sent as ZCL_INT32U with the reset and
        /// erase-card attributes respectively.
        /// </summary>
        private const uint m_EncoderResetSignature = 0xA0B1C0C1;
        private bool m_EraseCard;
        private const uint m_EraseCardSignature = 0x11a2b1b2;

        private bool m_TimeRequest;

        private bool m_RequestIdentify;
        private byte m_IdentifyRequestVal;
        private byte m_CardPresenceWaitVal;
        private bool m_SetCardPresenceDetection;
        private byte m_CardRemovedWaitVal;
        private bool m_SetCardRemovalDetection;
        private bool m_CardDetectedVal;
        /// <summary>
        /// Stays 0xff until a CARD_TYPE attribute with at least one byte arrives; an empty payload
        /// leaves it unchanged.
        /// </summary>
        private byte m_CardType = 0xff;
        /// <summary>
        /// Starts as a 16-byte zero buffer, and each non-empty inbound UID replaces it with an
        /// exact-length copy, so its length follows the last UID received.
        /// </summary>
        private byte[] m_CardUID = new byte[0x10];
        private bool m_CardIsPlus;

        /// <summary>
        /// One flag gates TIME_SET, UTC_TIME_SET and UTC_OFFSET outbound; SupportESSDeviceTimeSet
        /// decides which of them are sent.
        /// </summary>
        private bool m_SetTime;
        /// <summary>
        /// Filled from an inbound TIME_SET and overwritten with the local clock each time TIME_SET
        /// is emitted; callers can read it only through TimeSetVal.
        /// </summary>
        private DateTime m_TimeSetVal;
        private DateTime m_UTCTimeSetVal;
        private Int16 m_UTCOffset;

        public bool ResetEncoder { get => m_ResetEncoder; set => m_ResetEncoder = value; }
        public bool EraseCard { get => m_EraseCard; set => m_EraseCard = value; }

        public bool TimeRequest { get => m_TimeRequest; set => m_TimeRequest = value; }

        public bool RequestIdentify { get => m_RequestIdentify; set => m_RequestIdentify = value; }
        public byte IdentifyRequestVal { get => m_IdentifyRequestVal; set => m_IdentifyRequestVal = value; }
        public byte CardPresenceWaitVal { get => m_CardPresenceWaitVal; set => m_CardPresenceWaitVal = value; }
        public bool SetCardPresenceDetection { get => m_SetCardPresenceDetection; set => m_SetCardPresenceDetection = value; }
        public byte CardRemovedWaitVal { get => m_CardRemovedWaitVal; set => m_CardRemovedWaitVal = value; }
        public bool SetCardRemovalDetection { get => m_SetCardRemovalDetection; set => m_SetCardRemovalDetection = value; }

        public bool CardDetectedVal { get => m_CardDetectedVal; set => m_CardDetectedVal = value; }
        public bool CardIsPlus { get => m_CardIsPlus; set => m_CardIsPlus = value; }
        public byte CardType { get => m_CardType; set => m_CardType = value; }
        public byte[] CardUID { get => m_CardUID; set => m_CardUID = value; }

        public bool SetTime { get => m_SetTime; set => m_SetTime = value; }
        public DateTime TimeSetVal => m_TimeSetVal;
        public DateTime UTCTimeSetVal { get => m_UTCTimeSetVal; set => m_UTCTimeSetVal = value; }
        public Int16 UTCOffset { get => m_UTCOffset; set => m_UTCOffset = value; }
        public iDHSP_MiscellaneousControl(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            // Only the enum type of this member matters, so the array holds all thirteen IDs.
            var enumType = eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_ENCODER_RESET;
            return Enum.GetValues(enumType.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        protected override bool MapFromAttributs(ushort ID, Object oData, ushort iIndex)
        {
            bool bStatus = false;

            try
            {
                // The transaction ID is handled before the switch; DeSerialize reads
                // Marshal.SizeOf(TransactionID) bytes into a boxed copy, which is converted back
                // to UInt32.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)//MFG specific Command - Status - TransactionID
                {

                    var oDataByteArray = (Byte[])oData;
                    object tmpTransactionID = TransactionID;
                    DeSerialize(ref oDataByteArray, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref tmpTransactionID);
                    TransactionID = Convert.ToUInt32(tmpTransactionID);

                    bStatus = true;
                }
                else
                {
                    switch ((eMiscellaneousControlAttributes)ID)
                    {
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_TIME_REQUEST:
                            m_TimeRequest = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_ENCODER_RESET:
                            Byte[] tmpValue = (Byte[])oData;
                            object tmpResetEncoder = m_EncoderResetSignature;

                            DeSerialize(ref tmpValue, Marshal.SizeOf(m_EncoderResetSignature), m_EncoderResetSignature.GetType(), ref tmpResetEncoder);
                            m_ResetEncoder = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_REQUEST_IDENTIFY:
                            Byte[] oDataByteArray = (Byte[])oData;
                            object tmpIdentifyRequestVal = m_IdentifyRequestVal;

                            // Marshal.SizeOf of a byte is 1, so exactly one byte is read as the
                            // identify value; the raised flag lets it be echoed outbound as
                            // ZCL_INT8U.
                            DeSerialize(ref oDataByteArray, Marshal.SizeOf(m_IdentifyRequestVal), m_IdentifyRequestVal.GetType(), ref tmpIdentifyRequestVal);
                            m_IdentifyRequestVal = Convert.ToByte(tmpIdentifyRequestVal);

                            m_RequestIdentify = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_TIME_SET:
                            uint tmpT = 0;
                            Byte[] oDataByteArrayT = (Byte[])oData;
                            object tmpRet = tmpT;

                            // The 32-bit value is read into a boxed uint and BuildTimestamp turns
                            // it into a DateTime; receiving it also raises m_SetTime.
                            DeSerialize(ref oDataByteArrayT, Marshal.SizeOf(tmpT), tmpT.GetType(), ref tmpRet);
                            m_TimeSetVal = BuildTimestamp(Convert.ToUInt32(tmpRet));

                            m_SetTime = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_ERASE_CARD:
                            m_EraseCard = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_SET_DETECT_CARD_PRESENCE:
                            Byte[] tmpPresence = (Byte[])oData;
                            object tmpCardPresenceWaitVal = m_CardPresenceWaitVal;

                            // Uses the same one-byte read as identify, and the stored wait value
                            // and flag feed the outbound SET_DETECT_CARD_PRESENCE case; card
                            // removal below works the same way.
                            DeSerialize(ref tmpPresence, Marshal.SizeOf(m_CardPresenceWaitVal), m_CardPresenceWaitVal.GetType(), ref tmpCardPresenceWaitVal);
                            m_CardPresenceWaitVal = Convert.ToByte(tmpCardPresenceWaitVal);

                            m_SetCardPresenceDetection = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_SET_DETECT_CARD_REMOVED:
                            Byte[] tmpRemove = (Byte[])oData;
                            object tmpCardRemovedWaitVal = m_CardRemovedWaitVal;

                            DeSerialize(ref tmpRemove, Marshal.SizeOf(m_CardRemovedWaitVal), m_CardRemovedWaitVal.GetType(), ref tmpCardRemovedWaitVal);
                            m_CardRemovedWaitVal = Convert.ToByte(tmpCardRemovedWaitVal);

                            m_SetCardRemovalDetection = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_DETECTED:
                            Byte[] tmpCardDetected = (Byte[])oData;
                            // Convert.ToBoolean on a byte gives false only for 0x00, so 0x01 or
                            // 0xFF give true; an empty payload keeps the old value but still
                            // returns true.
                            if (tmpCardDetected.Length > 0)
                            {
                                m_CardDetectedVal = Convert.ToBoolean(tmpCardDetected[0]);
                            }
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_TYPE:
                            Byte[] tmpCardType = (Byte[])oData;
                            if (tmpCardType.Length > 0)
                            {
                                m_CardType = Convert.ToByte(tmpCardType[0]);
                            }
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_UID:
                            Byte[] tmpCardUID = (Byte[])oData;
                            if (tmpCardUID.Length > 0)
                            {                                
                                // The copy goes into a new array, so the stored UID never shares
                                // the caller's buffer; a 7-byte UID, for example, leaves CardUID 7
                                // bytes long, not 16.
                                m_CardUID = new byte[tmpCardUID.Length];
                                Array.Copy(tmpCardUID, m_CardUID, tmpCardUID.Length);
                            }
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_CARD_ISPLUS:
                            Byte[] tmpCardIsPlus = (Byte[])oData;
                            if (tmpCardIsPlus.Length > 0)
                            {
                                m_CardIsPlus = Convert.ToBoolean(tmpCardIsPlus[0]);
                            }
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_UTC_TIME_SET:
                            uint tmpUtT = 0;
                            Byte[] oDataUtByteArray = (Byte[])oData;
                            object tmpUtRet = tmpUtT;

                            DeSerialize(ref oDataUtByteArray, Marshal.SizeOf(tmpUtT), tmpUtT.GetType(), ref tmpUtRet);
                            // Decoded the same way as TIME_SET, and it also raises m_SetTime, so
                            // on the outbound side the same flag is then read against
                            // SupportESSDeviceTimeSet.
                            m_UTCTimeSetVal = BuildTimestamp(Convert.ToUInt32(tmpUtRet));

                            m_SetTime = true;
                            bStatus = true;
                            break;
                        case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_UTC_OFFSET:
                            Byte[] oDataByteArrayUO = (Byte[])oData;
                            object tmpUOByte = m_UTCOffset;

                            // The offset is read as a signed 16-bit value (Marshal.SizeOf gives 2
                            // bytes), and on its own it does not raise m_SetTime.
                            DeSerialize(ref oDataByteArrayUO, Marshal.SizeOf(m_UTCOffset), m_UTCOffset.GetType(), ref tmpUOByte);
                            m_UTCOffset = Convert.ToInt16(tmpUOByte);

                            bStatus = true;
                            break;
                        default:
                            {
                                // All thirteen IDs have an inbound case, so only an ID outside the
                                // enum reaches here.
                                bStatus = false;
                                break;
                            }
                    }
                }//if-else

            }
            catch (Exception e)
            {
                // A failed cast, a null payload reaching Length, or any exception from DeSerialize
                // is logged here and reported as false.
                bStatus = false;
                m_EventLog.LogError("iDHSP_MiscellaneousControl:MapFromAttributs failed: ", e);
            }
            return bStatus;
        }

        protected override Boolean MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            Boolean bStatus = false;

            try
            {
                switch ((eMiscellaneousControlAttributes)ID)
                {

                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_ENCODER_RESET:
                        // Emitting reset clears m_EraseCard; if both flags are set and attributes
                        // are mapped in ascending ID order, reset (0x1000) is visited before erase
                        // (0x1004), so only reset goes out.
                        if (m_ResetEncoder)
                        {
                            m_EraseCard = false;
                            oData = m_EncoderResetSignature;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_REQUEST_IDENTIFY:
                        if (m_RequestIdentify)
                        {
                            oData = m_IdentifyRequestVal;
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_TIME_REQUEST:
                        if (m_TimeRequest)
                        {
                            // A time request goes out with null data and the ZCL_NO_DATA type.
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_TIME_SET:
                        // Sent only when SupportESSDeviceTimeSet is false, and stamped with
                        // DateTime.Now at mapping time. With SetTime true and support false, this
                        // is the only time attribute sent; with support true, UTC_TIME_SET and
                        // UTC_OFFSET are sent instead.
                        if ((m_SetTime && !SupportESSDeviceTimeSet))
                        {
                            m_TimeSetVal = DateTime.Now;
                            oData = BuildTimestamp(m_TimeSetVal);
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_ERASE_CARD:
                        if (m_EraseCard)
                        {
                            // Mirrors the reset case: emitting erase clears m_ResetEncoder, so
                            // whichever of the two is mapped first suppresses the other.
                            m_ResetEncoder = false;
                            oData = m_EraseCardSignature;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_SET_DETECT_CARD_PRESENCE:
                        if (m_SetCardPresenceDetection)
                        {
                            // Wait values go out as single ZCL_INT8U bytes, the same width they
                            // are read with.
                            oData = m_CardPresenceWaitVal;
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_SET_DETECT_CARD_REMOVED:
                        if (m_SetCardRemovalDetection)
                        {
                            oData = m_CardRemovedWaitVal;
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_UTC_TIME_SET:
                        if ((m_SetTime && SupportESSDeviceTimeSet))
                        {
                            // UTC time is taken from DateTime.UtcNow at mapping time, but
                            // m_UTCOffset is not computed and goes out as whatever was last set or
                            // received.
                            m_UTCTimeSetVal = DateTime.UtcNow;
                            oData = BuildTimestamp(m_UTCTimeSetVal);
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eMiscellaneousControlAttributes.OSGIP_MISC_CONTROL_UTC_OFFSET:
                        if ((m_SetTime && SupportESSDeviceTimeSet))
                        {
                            // Sent as ZCL_INT16S, matching the signed 16-bit inbound read.
                            oData = m_UTCOffset;
                            AType = eAttributeTypes.ZCL_INT16S_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    default:
                        // CARD_DETECTED, CARD_TYPE, CARD_UID and CARD_ISPLUS have no outbound case
                        // and end here with false, as do unknown IDs.
                        bStatus = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bStatus = false;
                m_EventLog.LogError("iDHSP_MiscellaneousControl:MapToAttributs failed: ", e);
            }
            return bStatus;
        }
    }
}
