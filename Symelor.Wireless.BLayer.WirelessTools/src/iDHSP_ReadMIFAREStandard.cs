using Symelor.Framework.Toolbox;
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Message that reads card blocks. Keys and the block list live in two forms: byte arrays
    /// filled from the wire and strings used for display and editing. MapToAttributs builds the
    /// wire values from the strings.
    /// </summary>
    [Serializable]
    public class iDHSP_ReadMIFAREStandard : iDHSP
    {
        /// <summary>
        /// Key A of the Block to be read
        /// </summary>
        private byte[] m_KeyA;

        /// <summary>
        /// Key B of the Block to be read
        /// </summary>
        private byte[] m_KeyB;

        /// <summary>
        /// Block Number to be read
        /// Only the least-significant octet should be filled in by the Data Preparation.
        /// </summary>
        private byte[] m_ReadBlockList;

        /// <summary>
        ///  Indicate if it's the last block-list to read
        /// </summary>
        private bool m_ReadEnd;

        /// <summary>
        /// Indicate if it's necessary for Mifare authentication using key A computed by CUPID-Matrix-Key 
        /// </summary>
        private bool m_bUseKeyAuto;

        /// <summary>
        /// Hex text of key A; MapToAttributs reads this string, not the byte array, when building
        /// the message.
        /// </summary>
        public string sKeyA
        {
            set
            {
                m_sKeyA = value;
            }
            get
            {
                return m_sKeyA;
            }

        }

        public string sKeyB
        {
            set
            {
                m_sKeyB = value;
            }
            get
            {
                return m_sKeyB;
            }
        }

        /// <summary>
        /// Comma-separated decimal block numbers, for example "4,5,6". MapToAttributs turns it into
        /// the bytes 4, 5, 6.
        /// </summary>
        public string sReadBlockList
        {
            set
            {
                m_sReadBlockList = value;
            }
            get
            {
                return m_sReadBlockList;
            }
        }
        
        public bool ReadEnd
        {
            set
            {
                m_ReadEnd = value;
            }
            get
            {
                return m_ReadEnd;
            }
        }

        public bool useKeyAuto
        {
            set
            {
                m_bUseKeyAuto = value;
            }
            get
            {
                return m_bUseKeyAuto;
            }
        }

        /// <summary>
        /// Only set by received data or by MapToAttributs; there is no setter, so sKeyA is the way
        /// to change the key that gets sent.
        /// </summary>
        public byte[] KeyA
        {
            get
            {
                return m_KeyA;
            }
        }      
       
        public byte[] KeyB
        {
            get
            {
                return m_KeyB;
            }
        }

        public byte[] ReadBlockList
        {
            get
            {
                return m_ReadBlockList;
            }
        }

        /// <summary>
        /// For "Key" Authentication Method using Key A or Key B computed
        /// by CUPID-Matrix-Key Scheme
        /// </summary>
        private readonly byte[] m_ConstKeyAutoData = new byte[] { 0x01, 0x1a, 0x2b, 0x11, 0x22, 0xb3 };
         
        /// <summary>
        /// Empty strings mean "not set": MapToAttributs then leaves that attribute out.
        /// </summary>
        private string m_sKeyA = string.Empty;
        private string m_sKeyB = string.Empty;
        private string m_sReadBlockList = string.Empty;
        /// <summary>
        /// ctor
        /// </summary>
        public iDHSP_ReadMIFAREStandard(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// This assigns the enumerated type of this class to its base.
        /// It is this type of enumeration which defines what is this classes attributes.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eiDHSP_ReadMIFAREStandardAttributes enumTypes = eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_BLOCKNUMBER_LIST;
            return Enum.GetValues(enumTypes.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Evaulates how many attributes contained in this class.
        /// </summary>
        /// <returns>Number of attributes</returns>
        protected override int GetMessageItemCT()
        {
            // Only one item group is ever emitted, however many blocks are in the list.
            return 1;
        }

        /// <summary>
        /// Emumeration of supported attributes for class id OSGIP_READ_MIFARE_STANDARD
        /// </summary>
        public enum eiDHSP_ReadMIFAREStandardAttributes : int
        {
            ///
            /// Range 0x700 - 0x8FF attributes
            ///
            /// <summary>
            /// Key A for MIARE
            /// </summary>
            OSGIP_READ_MIFARE_STANDARD_KEY_A = 0x700,
            /// <summary>
            /// Key B for MIARE
            /// </summary>
            OSGIP_READ_MIFARE_STANDARD_KEY_B,
            /// <summary>
            /// BlockNumber list to be read 
            /// </summary>
            OSGIP_READ_MIFARE_STANDARD_READ_BLOCKNUMBER_LIST,
            /// <summary>
            /// end of command
            /// </summary>
            OSGIP_READ_MIFARE_STANDARD_READ_END,
            /// <summary>
            /// Using Mifare Key Auto-Select Method (computed by CUPID-Matrix-Key)
            /// </summary>
            OSGIP_READ_MIFARE_STANDARD_READ_KEYAUTO 
        }

        /// <summary>
        /// Maps the specified attribute to its class object.
        /// </summary>
        /// <param name="ID">The OSGIP attribute ID.</param>
        /// <param name="oData">The attribute value.</param>
        /// <returns>true iff successful.</returns>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bResult = false;
            try
            {
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID) //0xf000 = Transacion ID
                {
                    byte[] byTransactionID = (byte[])oData;
                    object oValue = TransactionID;
                    DeSerialize(ref byTransactionID, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oValue);
                    TransactionID = Convert.ToUInt32(oValue);
                    bResult = true;
                }
                else
                {
                    switch ((eiDHSP_ReadMIFAREStandardAttributes)ID)
                    {
                        case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_KEY_A:
                            // The 6-byte array is replaced at once by the received array, whose
                            // length is kept as it arrived.
                            m_KeyA = new byte[6];
                            m_KeyA = (byte[])oData;
                            // The hex text is kept in step so a received key shows up in sKeyA and
                            // is sent again as is.
                            Hex hexA = new Hex(m_KeyA);
                            m_sKeyA = hexA.ToString();
                            bResult = true;
                            break;
                        case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_KEY_B:
                            m_KeyB = new byte[6];
                            m_KeyB = (byte[])oData;
                            Hex hexB = new Hex(m_KeyB);
                            m_sKeyB = hexB.ToString();
                            bResult = true;
                            break;
                        case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_BLOCKNUMBER_LIST:
                            byte[] temp;
                            temp = (byte[])oData;
                            m_ReadBlockList = new byte[temp.Length];
                            // Only the byte array is set here; sReadBlockList stays stale until
                            // GetReadBlockListWithCommans is called.
                            m_ReadBlockList = temp;
                            bResult = true;
                            break;
                        case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_END:
                            // The end and auto flags are only ever set to true here, never
                            // cleared.
                            m_ReadEnd = true;
                            bResult = true;
                            break;
                        case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_KEYAUTO:
                            m_bUseKeyAuto = true;
                            bResult = true;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_ReadMIFAREStandard:MapFromAttributs failed: ", ex);
            }

            return bResult;
        }

        /// <summary>
        /// Maps the specified attribute to its class object.
        /// </summary>
        /// <param name="ID">The OSGIP attribute ID.</param>
        /// <param name="oData">The attribute value.</param>
        /// <returns>true iff successful.</returns>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bResult = false;
            Hex hexA = null;

            try
            {
                switch ((eiDHSP_ReadMIFAREStandardAttributes)ID)
                {
                    case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_KEY_A:
                        // The key bytes are rebuilt from the hex string each time, which
                        // overwrites the byte array received earlier.
                        if (m_sKeyA != string.Empty)
                        {
                            hexA = new Hex(m_sKeyA);
                            m_KeyA = hexA.ToBytes();
                            oData = m_KeyA;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_KEY_B:
                        if (m_sKeyB != string.Empty)
                        {
                            hexA = new Hex(m_sKeyB);
                            m_KeyB = hexA.ToBytes();
                            oData = m_KeyB;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_BLOCKNUMBER_LIST:
                        if (m_sReadBlockList != string.Empty)
                        {
                            string temp;
                            String[] arrayReadBlockList;
                            temp = m_sReadBlockList;
                            // Every comma-separated part must parse as a decimal byte from 0 to
                            // 255. An empty part, for example from "4,,5" or a trailing comma, or
                            // any value out of range throws. That is caught below, so the
                            // attribute is left out.
                            arrayReadBlockList = temp.Split(',');
                            m_ReadBlockList = new byte[arrayReadBlockList.Length];

                            for (int i = 0; i < arrayReadBlockList.Length; i++)
                            {
                                m_ReadBlockList[i] = Convert.ToByte(arrayReadBlockList[i]);
                            }
                            oData = m_ReadBlockList;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_KEYAUTO:
                        if (m_bUseKeyAuto)
                        {
                            // With auto key selection, the fixed 6-byte marker is sent in place of
                            // a key value.
                            oData = m_ConstKeyAutoData;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    case eiDHSP_ReadMIFAREStandardAttributes.OSGIP_READ_MIFARE_STANDARD_READ_END:
                        if (m_ReadEnd)
                        {
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    default:
                        bResult = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_ReadMIFAREStandard:MapToAttributs failed: ", ex);
            }

            return bResult;
        }

        /// <summary>
        /// Create the Block Number list with commas, which is displayed in the Linking GUI.
        /// </summary>
        public void GetReadBlockListWithCommans()
        {
            string sReadBlockList = string.Empty;

            try
            {
                m_sReadBlockList = string.Empty;
                foreach (Byte readBlockList in m_ReadBlockList)
                {
                    sReadBlockList = sReadBlockList + readBlockList + ",";
                }
                // Trims the single comma the loop appends after the last number.
                m_sReadBlockList = sReadBlockList.TrimEnd(',');
            }
            catch (Exception ex)
            {
                m_EventLog.LogError(ex);
            }
        }
    }
}
