/*
 * Holds the result of reading MIFARE card blocks: each block record is 18 bytes (a read status
 * byte, a block number byte and 16 data bytes), plus a separate card type. When an incoming
 * READ_BLOCK_DATA attribute is mapped in, its record becomes the current buffer and a copy is
 * appended to m_BlockList. When mapping out, iIndex selects a stored record, which is copied back
 * into the current buffer before encoding. GetMessageItemCT reports the list size. AnalyseDataRead
 * separately splits the current buffer into status, block number, the 16 data bytes and a hex
 * string.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Summary description for iDHSP_ReadMIFAREResult.
    /// </summary>
    [Serializable()]
    public class iDHSP_ReadMIFAREResult : iDHSP

    {
        
        

        /// <summary>
        /// Attribute IDs 0x0600 and 0x0601; other IDs are ignored on input and rejected on output.
        /// </summary>
        public enum eReadMIFAREResultAttributes
        {
            OSGIP_READ_MIFARE_READ_BLOCK_DATA = 0x0600,
            OSGIP_READ_MIFARE_CARD_TYPE       = 0x0601

        }

        /// <summary>
        /// Values follow declaration order: Timeout 0, ReadError 1, Success 2, Invalid 3, and OK is
        /// a second name for 2. A status byte outside 0 to 3 still casts without error, to an
        /// unnamed value.
        /// </summary>
        public enum eReadResult
        {
            Timeout = 0,
            ReadError,
            Success,
            Invalid,
            OK = Success


        }

        // Mifare Card Types
        public enum eMFCardType
        {
            KC_UltraLight   = 0,
            KC_1K           = 8,
            KC_Mini         = 9,
            KC_4K           = 24,
            KC_2K_Plus      = 253,
            KC_4K_Plus      = 254,
            KC_UNDEF        = 255
        }
        
        /// <summary>
        /// Fixed record length: the status and block bytes plus 16 data bytes, 2 + 16 = 18.
        /// </summary>
        public int CompleteBlockDataReadLength
        {
            get { return m_CompleteBlockDataReadLength; }
        }

        public byte[] CompleteBlockDataRead
        {
            get { return m_CompleteBlockDataRead; }
            set { m_CompleteBlockDataRead = value; }
        }

        public eReadResult ReadStatus
        {
            get { return m_ReadStatus; }
            set { m_ReadStatus = value; }
        }


        public int BlockNumberRead
        {
            get { return m_BlockNumberRead; }
            set { m_BlockNumberRead = value; }
        }

        public eMFCardType CardType
        {
            get { return m_CardType; }
            set { m_CardType = value; }
        }
        /// <summary>
        /// Stays KC_1K until a card type attribute is mapped in.
        /// </summary>
        eMFCardType m_CardType = eMFCardType.KC_1K;



        public byte[] CardUID
        {
            get { return m_CardUID; }
            set { m_CardUID = value; }
        }
 
        public int DataOnlyBufferLength
        {
            get { return m_DataOnlyBufferLength; }
        }
  

        public byte[] DataOnlyRead
        {
            get { return m_DataOnlyRead; }
            set { m_DataOnlyRead = value; }
        }

        /// <summary>
        /// Empty until AnalyseDataRead succeeds; after that it holds the Hex text of the 16 data
        /// bytes.
        /// </summary>
        public string sDataOnlyRead
        {
            get { return m_sDataOnlyRead; }
        }
        

        string m_sDataOnlyRead= String.Empty;

        /// <summary>
        /// One stored block record; byte 1 of its array serves as the block ID for duplicate
        /// checks.
        /// </summary>
        [Serializable()]
        public class BlockInfo
        {
            public byte[]       m_CompleteBlockDataRead;
            
        }
        
               

        const int   m_CompleteBlockDataReadLength = 18;
        const int   m_DataOnlyBufferLength = 16;
        byte[] m_CompleteBlockDataRead;
        byte[] m_CardUID;
        eReadResult m_ReadStatus;
        int m_BlockNumberRead;
        byte[] m_DataOnlyRead;

        /// <summary>
        /// Created by Init, so a fresh instance starts with no blocks; MapToAttributs reads records
        /// from it by index.
        /// </summary>
        List<BlockInfo> m_BlockList;

      

        public iDHSP_ReadMIFAREResult(eEncoderMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Appends a copy of the current buffer, so later changes to the buffer do not alter the
        /// stored record. No duplicate check is done, and a null buffer adds nothing.
        /// </summary>
        public void AddToList()
        {
            BlockInfo temp = null;

            try
            {
                if (!Equals(m_CompleteBlockDataRead, null))
                {
                    temp = new BlockInfo();

                    temp.m_CompleteBlockDataRead = new byte[m_CompleteBlockDataRead.Length];
                    m_CompleteBlockDataRead.CopyTo(temp.m_CompleteBlockDataRead, 0);

                    this.m_BlockList.Add(temp);
                }

            }
            catch (Exception ex)
            {
                m_EventLog.LogError("iDHSP_ReadMIFAREResult:AddToList failed:", ex);
            }
        }

        /// <summary>
        /// Unlike the parameterless overload, stores the caller's BlockInfo by reference. It
        /// refuses the item when it is null or when a record with the same block number (byte 1) is
        /// already listed. An item whose array is null or shorter than 2 bytes throws on the index,
        /// which is logged and returned as false.
        /// </summary>
        public bool AddToList(BlockInfo AnItem)
        {
            bool retVal = true;

            try
            {
                if (AnItem == null)
                {
                    retVal = false;

                }
                else if (!BlockIDExistInList(AnItem.m_CompleteBlockDataRead[1]))
                {
                    m_BlockList.Add(AnItem);
                }
                else
                {
                    retVal = false;
                }
            }
            catch (Exception ex)
            {
                retVal = false;
                m_EventLog.LogError("XDHSP_GatewayRouterIdentification:AddToList1 failed: ", ex);
            }

            return retVal;
        }

        /// <summary>
        /// Static so that the static predicate IsEqualBlockID can read it. It is shared by all
        /// instances and must be set right before each Find.
        /// </summary>
        static byte CurrentBlockID;
        /// <summary>
        /// Matches records that have at least two bytes and whose byte 1 equals CurrentBlockID;
        /// shorter records never match.
        /// </summary>
        static bool IsEqualBlockID(BlockInfo obj)
        {
            if ((obj.m_CompleteBlockDataRead.Length >= 2) && (obj.m_CompleteBlockDataRead[1] == CurrentBlockID))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Example: with stored records for blocks 4 and 5, blockID 5 sets CurrentBlockID to 5,
        /// Find returns the block 5 record and the result is true. A null list counts as no match.
        /// </summary>
        private bool BlockIDExistInList(byte blockID)
        {

            CurrentBlockID = blockID;

            if (null != m_BlockList)
            {
                if (null == m_BlockList.Find(IsEqualBlockID))
                {
                    return (false);
                }
                else
                {
                    return (true);
                }
            }


            return (false);

        }


        
       

        /// <summary>
        /// Number of stored records, which is 0 after Init until blocks arrive; 1 is returned only
        /// when the list is null.
        /// </summary>
        protected override int GetMessageItemCT()
        {

            if (null != m_BlockList)
            {
                return (m_BlockList.Count);
            }
            else
            {
                return (1);
            }
        }

        /// <summary>
        /// The end-of-stream global attribute and unknown IDs leave result false without logging. A
        /// non-byte[] oData makes a cast throw, which is logged and returned as false.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool result = false;

            try
            {

                if (OSGIP_MESSAGE_ATTRIBUTE_ID == ID)
                {
                    byte[] oMessageTypeStream = (byte[])oData;
                    object oTemp = this.TransactionID;

                    DeSerialize(ref oMessageTypeStream, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTemp);
                    this.TransactionID = Convert.ToUInt32(oTemp);
                    result = true;

                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS != ID)
                {
                    switch ((eReadMIFAREResultAttributes)ID)
                    {
                        case eReadMIFAREResultAttributes.OSGIP_READ_MIFARE_READ_BLOCK_DATA:

                            //always clear the buffer
                            m_CompleteBlockDataRead = new byte[m_CompleteBlockDataReadLength];

                            // From here the current buffer is the caller's array itself, while the
                            // list gets its own copy through AddToList.
                            m_CompleteBlockDataRead = (byte[])oData;

                            // The length checks let short records through: an empty array sets
                            // nothing, and a one-byte array sets only the status. Example: {2, 5,
                            // ...} gives status Success and block number 5.
                            if (0 != m_CompleteBlockDataRead.Length)
                            {
                                m_ReadStatus = (eReadResult)m_CompleteBlockDataRead[0];
                            }

                            if (1 < m_CompleteBlockDataRead.Length)
                            {
                                m_BlockNumberRead = Convert.ToInt16(m_CompleteBlockDataRead[1]);
                            }

                            // Every received item is stored in the block list and also becomes
                            // the current buffer.
                            this.AddToList();

                            result = true;

                            break;

                        case eReadMIFAREResultAttributes.OSGIP_READ_MIFARE_CARD_TYPE:
                            byte btCardType = (byte)0;
                            byte[] oBuf = (byte[])oData;
                            object oTempCardType = (object)btCardType;
                            // Decodes one byte, e.g. 24 becomes KC_4K; a value with no name still
                            // casts without error.
                            DeSerialize(ref oBuf, Marshal.SizeOf(btCardType), btCardType.GetType(), ref oTempCardType);
                            m_CardType = (eMFCardType)Convert.ToInt16(oTempCardType);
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
                m_EventLog.LogError("iDHSP_ReadMIFAREResult:MapFromAttributs failed: ", ex);
            }

            return result;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool result = false;

            try
            {
                //iDH V4

                BlockInfo StoredItem = null;


                // When iIndex names a stored record, a copy of it replaces the current buffer;
                // otherwise the buffer left by the last input or earlier call is used.
                if (null != m_BlockList)
                {
                    if (m_BlockList.Count > iIndex)
                    {
                        StoredItem = m_BlockList[iIndex];

                        m_CompleteBlockDataRead = new byte[StoredItem.m_CompleteBlockDataRead.Length];
                        StoredItem.m_CompleteBlockDataRead.CopyTo(m_CompleteBlockDataRead, 0);
                    }
                }

                switch ((eReadMIFAREResultAttributes)ID)
                {
                    case eReadMIFAREResultAttributes.OSGIP_READ_MIFARE_READ_BLOCK_DATA:

                        // The header bytes come from m_ReadStatus and m_BlockNumberRead. A block
                        // number outside 0 to 255 makes Convert.ToByte throw, which is logged and
                        // returned as false. Example: Success and block 4 give {2, 4}.
                        byte[] btReadResultBlockNumber = new byte[2] { Convert.ToByte(Convert.ToInt16(m_ReadStatus)), Convert.ToByte(Convert.ToInt16(m_BlockNumberRead)) };

                        byte[] btBlock = new byte[m_CompleteBlockDataReadLength];


                        Array.Copy(btReadResultBlockNumber, 0, btBlock, 0, 2);
                        // Copies 16 bytes starting at buffer index 2, so the data part of the
                        // output holds buffer bytes 2 to 17. Throws and returns false if the
                        // buffer is null or shorter than 18.
                        Array.Copy(m_CompleteBlockDataRead, 2, btBlock, 2, m_DataOnlyBufferLength);

                        oData = btBlock;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        result = true;
                        break;
                    
                    case eReadMIFAREResultAttributes.OSGIP_READ_MIFARE_CARD_TYPE:

                        // The card type goes out as a single 8-bit enum byte, e.g. KC_4K_Plus as
                        // 254.
                        byte SerCardType = Convert.ToByte(Convert.ToInt16(m_CardType));

                        oData = SerCardType;

                        AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        result = true;

                        break;
                    

                     default:
                        result = false;
                        break;
                }

            }
            catch (Exception ex)
            {
                result = false;
                m_EventLog.LogError("iDHSP_ReadMIFAREResult:MapToAttributs failed: ", ex);
            }

            return result;
        }


        /// <summary>
        /// Split read data into variables
        /// </summary>
        /// <returns></returns>
        public bool AnalyseDataRead()
        {
            // Works only on a buffer of exactly 18 bytes: any other length returns false without
            // logging, and a null buffer throws inside the try and is logged. It reads the current
            // buffer, so it follows the last record mapped in or selected by MapToAttributs.
            bool result = false;
            
            try
            {
                // total number of chars must be two given from XML file
                // 2 status bytes + (data block,14 bytes data + 2 CRC bytes or
                // + polling frame 16 bytes)
            
                if ((m_CompleteBlockDataRead.Length == m_CompleteBlockDataReadLength) )
                {
                    m_ReadStatus    = (eReadResult)Convert.ToInt16(m_CompleteBlockDataRead[0]);
                    m_BlockNumberRead = Convert.ToInt16(m_CompleteBlockDataRead[1]);

                    m_DataOnlyRead = new byte[m_DataOnlyBufferLength];
                
                    // Bytes 2 to 17 of the record become the 16 data bytes, at index 0 to 15 of
                    // m_DataOnlyRead.
                    Array.Copy(m_CompleteBlockDataRead,2,m_DataOnlyRead,0,m_DataOnlyBufferLength);
				
                    // convert to string
                    Symelor.Framework.Toolbox.Hex CardData = new Symelor.Framework.Toolbox.Hex(m_DataOnlyRead);
                    

                    // Text form of the data bytes, produced by the toolbox Hex class.
                    m_sDataOnlyRead = CardData.ToString();
                    result = true;
                }
				
            }
            catch(Exception ex)
            {
                m_EventLog.LogError("iDHSP_ReadMIFAREResult:AnalyseDataRead failed: ",ex);
            }
            
            return result;
        }

        /// <summary>
        /// Read-only view of the live list: later additions show through it, but the byte arrays
        /// inside each BlockInfo can still be changed.
        /// </summary>
        public IList<BlockInfo> GetBlockList()
        {
            return this.m_BlockList.AsReadOnly();
        }

        /// <summary>
        /// Returns both attribute IDs, 0x0600 and 0x0601; the default instance only supplies the
        /// type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eReadMIFAREResultAttributes sAttrib = new eReadMIFAREResultAttributes();
            return Enum.GetValues(sAttrib.GetType());
        }

        /// <summary>
        /// Replaces the block list, so calling Init again drops every stored record.
        /// </summary>
        protected override void Init()
        {
            base.Init();
            
            this.m_BlockList = new List<BlockInfo>();
        }


    }
}
