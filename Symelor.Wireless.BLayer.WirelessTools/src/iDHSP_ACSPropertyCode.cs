/*
 * Converts an encoder's property-code exchange between attribute IDs and fields, in both
 * directions. MapFromAttributs reads inbound attributes into m_PropertyCode and the request flag,
 * and MapToAttributs turns the same state back into outbound attributes. m_RequestPropertyCode is
 * the mode switch both methods share: while it is true the object carries a payload-free request,
 * and while it is false it carries the code itself. eProductType must be set before either map
 * runs, because every case checks it and the two lines convert between bytes and text differently.
 */
using System;
using System.Linq;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Requests and carries the property code of an encoder. eProductType picks which attribute
    /// pair applies: PROPERTY_CODE for Atlas, NORRAVIO_CODE for Norravio. Attributes of the other line
    /// are ignored.
    /// </summary>
    [Serializable]
    public class iDHSP_ACSPropertyCode : iDHSP
    {
        /// <summary>
        /// The IDs run 0x300 to 0x303: per product line, one request ID with no payload and one
        /// code ID with an octet-string payload.
        /// </summary>
        public enum eACSPropertyCodeAttributes { OSGIP_ACS_PROPERTY_CODE_REQUEST_PROPERTY_CODE = 0x300, OSGIP_ACS_PROPERTY_CODE_PROPERTYCODE = 0x0301, OSGIP_ACS_PROPERTY_CODE_REQUEST_NORRAVIO_CODE = 0x0302, OSGIP_ACS_PROPERTY_CODE_SAFLOKCODE = 0x0303 }

        /// <summary>
        /// Set when a request attribute arrives and cleared when a code arrives; MapToAttributs
        /// emits the request only while it is true and the code only while it is false, so one
        /// object never sends both.
        /// </summary>
        private bool m_RequestPropertyCode;
        /// <summary>
        /// Starts empty, so an object in code mode that was never filled sends a zero-length octet
        /// string.
        /// </summary>
        private string m_PropertyCode = string.Empty;
        private byte[] m_bPropertyCode;

        /// <summary>
        /// Any value other than Atlas or Norravio makes every switch case in both map methods break
        /// with false, so only an inbound transaction ID still maps.
        /// </summary>
        public eIPEncoderProductType eProductType;

        public bool RequestPropertyCode { get => m_RequestPropertyCode; set => m_RequestPropertyCode = value; }
        public string PropertyCode { get => m_PropertyCode; set => m_PropertyCode = value; }
        public iDHSP_ACSPropertyCode(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        protected override Array ClassAttributeEnumType()
        {
            eACSPropertyCodeAttributes enumType;
            // Either branch picks a member of eACSPropertyCodeAttributes, so GetType yields that
            // enum and the array holds all four IDs; filtering by product line happens inside the
            // map methods.
            enumType = (eProductType == eIPEncoderProductType.Atlas) ? eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_PROPERTYCODE : eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_SAFLOKCODE;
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
            int iPropertyLength = 0;
            bool bStatus = false;

            try
            {
                // The transaction ID is checked before the switch, so it is accepted for either
                // product line; DeSerialize reads Marshal.SizeOf(TransactionID) bytes into a boxed
                // copy, which is then converted back to UInt32.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID)//MFG specific Command - Status - TransactionID
                {

                    var oDataByteArray = (Byte[])oData;
                    object tmpTransactionID = TransactionID;
                    DeSerialize(ref oDataByteArray, System.Runtime.InteropServices.Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref tmpTransactionID);
                    TransactionID = Convert.ToUInt32(tmpTransactionID);

                    bStatus = true;
                }
                else
                {
                    // An ID belonging to the other product line breaks out with bStatus still
                    // false, as does an unknown ID.
                    switch ((eACSPropertyCodeAttributes)ID)
                    {
                        case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_REQUEST_PROPERTY_CODE:
                            if (eProductType != eIPEncoderProductType.Atlas)
                                break;
                            // Switches the object into request mode, so a later MapToAttributs
                            // answers with the request attribute rather than the code.
                            m_RequestPropertyCode = true;
                            bStatus = true;
                            break;
                        case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_REQUEST_NORRAVIO_CODE:
                            if (eProductType != eIPEncoderProductType.Norravio)
                                break;
                            m_RequestPropertyCode = true;
                            bStatus = true;
                            break;
                        case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_PROPERTYCODE:
                            if (eProductType != eIPEncoderProductType.Atlas)
                                break;
                            // The payload is kept as received and decoded as ASCII, where bytes
                            // above 0x7F become '?': for example {0x41, 0xC9} gives "A?".
                            iPropertyLength = ((Byte[])oData).Length;
                            m_bPropertyCode = new byte[iPropertyLength];
                            m_bPropertyCode = (Byte[])oData;
                            m_PropertyCode = Encoding.ASCII.GetString(m_bPropertyCode);
                            m_RequestPropertyCode = false;
                            bStatus = true;
                            break;
                        case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_SAFLOKCODE:
                            if (eProductType != eIPEncoderProductType.Norravio)
                                break;
                            iPropertyLength = ((Byte[])oData).Length;
                            m_bPropertyCode = new byte[iPropertyLength];
                            m_bPropertyCode = (Byte[])oData;
                            m_PropertyCode = String.Empty;

                            foreach (byte b in m_bPropertyCode)
                            {
                                // Norravio maps each byte to the char of the same value (Latin-1
                                // style), so all 256 values survive the round trip, unlike the
                                // ASCII path.
                                m_PropertyCode += Convert.ToChar(b).ToString();
                            }

                            m_RequestPropertyCode = false;
                            bStatus = true;
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                // A non-byte[] oData fails the cast and a null one fails on Length; both land
                // here, so the method returns false instead of throwing.
                bStatus = false;
                m_EventLog.LogError("iDHSP_ACSPropertyCode:MapFromAttributs failed: ", e);
            }
            return bStatus;
        }
        protected override Boolean MapToAttributs(UInt16 ID, ref Object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            Boolean bStatus = false;

            try
            {
                switch ((eACSPropertyCodeAttributes)ID)
                {
                    case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_REQUEST_PROPERTY_CODE:
                        if (eProductType != eIPEncoderProductType.Atlas)
                            break;
                        // A request goes out with null data and the ZCL_NO_DATA type, and only in
                        // request mode.
                        if (m_RequestPropertyCode)
                        {
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_REQUEST_NORRAVIO_CODE:
                        if (eProductType != eIPEncoderProductType.Norravio)
                            break;
                        if (m_RequestPropertyCode)
                        {
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_PROPERTYCODE:
                        if (eProductType != eIPEncoderProductType.Atlas)
                            break;
                        if (!m_RequestPropertyCode)
                        {
                            // Encoding.ASCII.GetBytes turns any character above 0x7F into '?'
                            // (0x3F), while "AB" gives {0x41, 0x42}.
                            m_bPropertyCode = Encoding.ASCII.GetBytes(m_PropertyCode);
                            oData = m_bPropertyCode;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    case eACSPropertyCodeAttributes.OSGIP_ACS_PROPERTY_CODE_SAFLOKCODE:
                        if (eProductType != eIPEncoderProductType.Norravio)
                            break;
                        if (!m_RequestPropertyCode)
                        {
                            // Reverses the inbound Norravio loop one char per byte by numeric
                            // value, so "AB" gives {0x41, 0x42}; a char above 0xFF makes
                            // Convert.ToByte throw OverflowException, which is caught below and
                            // gives false.
                            m_bPropertyCode = new byte[m_PropertyCode.Length];

                            for (int i = 0; i < m_PropertyCode.Length; i++)
                            {
                                m_bPropertyCode[i] = Convert.ToByte(m_PropertyCode.ElementAt<char>(i));
                            }
                            oData = m_bPropertyCode;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bStatus = true;
                        }
                        break;
                    default:
                        // The transaction ID has no outbound case and ends here, as does any
                        // unknown ID.
                        bStatus = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bStatus = false;
                m_EventLog.LogError("iDHSP_ACSPropertyCode:MapToAttributs failed: ", e);
            }
            return bStatus;
        }
    }
}
