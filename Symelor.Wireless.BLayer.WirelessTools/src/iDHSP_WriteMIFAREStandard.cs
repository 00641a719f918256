using Symelor.Framework.Toolbox;
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Message that writes one or more card blocks; each block's data, keys and flags are kept as a
    /// BlockInfo in m_BlockList, so the list length sets how many item groups go on the wire.
    /// </summary>
    [Serializable]
    public class iDHSP_WriteMIFAREStandard : iDHSP
    {
        //private form attributes
        private List<BlockInfo> m_BlockList;
        
        /// <summary>
        /// Key A of the Block to be written
        /// </summary>
        private byte[] m_KeyA;
        /// <summary>
        /// Key B of the Block to be written
        /// </summary>
        private byte[] m_KeyB;
        /// <summary>
        /// Data to be written to The Mifare block.
        /// </summary>
        private byte[] m_WriteBlockData;

        /// <summary>
        /// Write block number
        /// </summary>
        private int m_BlockNumber; 

        /// <summary>
        /// Indicate if this is the last block-data to be send
        /// </summary>
        private bool m_WriteEnd;

        /// <summary>
        /// Indicate if it's necessary for Mifare authentication using key A computed by CUPID-Matrix-Key 
        /// </summary>
        private bool m_bUseKeyAuto;

        /// <summary>
        /// Item whose attributes the fields hold while a message is read; 0 before the first.
        /// </summary>
        private ushort m_ReadItemIndex;

        public byte[] KeyA
        {
            get
            {
                return m_KeyA;
            }
            set
            {
                m_KeyA = value;
            }
        }

        public byte[] KeyB
        {
            get
            {
                return m_KeyB;
            }
            set
            {
                m_KeyB = value;
            }
        }

        public byte[] WriteBlockData
        {
            get
            {
                return m_WriteBlockData;
            }
            set
            {
                m_WriteBlockData = value;
            }
        }

        public int BlockNumber
        {
            get
            {
                return m_BlockNumber;
            }
            set
            {
                m_BlockNumber = value;
            }
        }

        public bool useKeyAuto
        {
            get
            {
                return m_bUseKeyAuto;
            }
            set
            {
                m_bUseKeyAuto = value;
            }
        }

        public bool WriteEnd
        {
            get
            {
                return m_WriteEnd;
            }
            set
            {
                m_WriteEnd = value;
            }
        }

        /// <summary>
        /// For "Key" Authentication Method using Key A or Key B computed
        /// by CUPID-Matrix-Key Scheme
        /// </summary>
        private readonly byte[] m_ConstKeyAutoData = new byte[] { 0x11, 0x1A, 0x2B, 0x1A, 0x2B, 0xB3 };

        /// <summary>
        /// ctor
        /// </summary>
        public iDHSP_WriteMIFAREStandard(eEncoderMessageClass eMessageID) : base(eMessageID)
        {
            // Init creates the empty block list, so the list is never null after construction
            // unless Init is overridden again.
            Init();
        }

        /// <summary>
        /// This assigns the enumerated type of this class to its base.
        /// It is this type of enumeration which defines what is this classes attributes.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eiDHSP_WriteMIFAREStandardAttributes enumTypes = eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_WRITE_BLOCK_DATA;
            // Any member of the enum serves here; only its type is used to list every attribute
            // this message supports.
            return Enum.GetValues(enumTypes.GetType());
        }

        protected override void Init()
        {
            base.Init();
            // Init replaces the list, so calling it again drops every block gathered so far.
            m_BlockList = new List<BlockInfo>();
        }

        public void AddToList()
        {
            try
            {
                // Snapshots the current fields into a new item; arrays are copied, so later
                // changes to KeyA, KeyB or WriteBlockData do not reach items already in the list.
                BlockInfo item = new BlockInfo();
       
                // A null field stays null in the item, and MapToAttributs then emits no attribute
                // for it.
                if (null != m_WriteBlockData)
                {
                    item.m_WriteBlockData = new byte[m_WriteBlockData.Length];
                    m_WriteBlockData.CopyTo(item.m_WriteBlockData, 0);
                }
                if (null != m_KeyA)
                {
                    item.m_KeyA = new byte[m_KeyA.Length];
                    m_KeyA.CopyTo(item.m_KeyA, 0);
                }
                if (null != m_KeyB)
                {
                    item.m_KeyB = new byte[m_KeyB.Length];
                    m_KeyB.CopyTo(item.m_KeyB, 0);
                }
                item.m_bUseKeyAuto = m_bUseKeyAuto;
                item.m_WriteEnd = m_WriteEnd;

                // Nothing is de-duplicated here; calling AddToList twice with the same fields adds
                // two items.
                m_BlockList.Add(item);
            }
            catch (Exception ex)
            {
                // A failure is only logged; the caller cannot tell that no item was added.
                m_EventLog.LogError("iDHSP_WriteMIFAREStandard:AddToList failed:", ex);
            }
        }
        /// <summary>
        /// Adds a caller-built item as is, without copying, so later changes to that item show in
        /// the list. Returns false for null or on failure.
        /// </summary>
        public bool AddToList(BlockInfo AnItem)
        {
            bool bResult = true;
            try
            {
                if (AnItem == null)
                {
                    bResult = false;
                }
                else
                {
                    m_BlockList.Add(AnItem);
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_WriteMIFAREStandard:AddToList1 failed: ", ex);
            }

            return bResult;
        }

        // Defines the condition for the block to be found, which means it has already been added to the list and should not be added again!
        private static bool IsEqualBlockID(BlockInfo obj)
        {
            // Matches on the first byte of the block data, which MapToAttributs also reads as the
            // block number. An item with null block data throws here instead of being skipped.
            if (obj != null &&
                    obj.m_WriteBlockData.Length >= 2 && 
                    obj.m_WriteBlockData[0] == CurrentBlockID)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        // Defines the list search by Block-ID
        private bool BlockIDExistInList(byte blockID)
        {
            // The search target is passed through a static field because the predicate takes only
            // the item, so two searches running at the same time on any instances would disturb
            // each other.
            CurrentBlockID = blockID;
            if(m_BlockList != null)
            {
                // Find returns the first match or null, so this only reports whether any item has
                // the block ID, not how many.
                if(m_BlockList.Find(IsEqualBlockID) == null)
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
            else
            {
                return false;
            }
        }
   
        static private byte CurrentBlockID;

     /// <summary>
        /// Evaulates how many attributes contained in this class.
        /// </summary>
        /// <returns>Number of attributes</returns>
        protected override int GetMessageItemCT()
        {
            // The count sets how many times MapToAttributs runs, one index per block; an empty
            // list gives zero item groups.
            if (null != m_BlockList)
                return m_BlockList.Count;
            else
                return 1;
        }

        /// <summary>
        /// Emumeration of supported attributes for class id OSGIP_WRITE_MIFARE_STANDARD
        /// </summary>
        public enum eiDHSP_WriteMIFAREStandardAttributes : int
        {
            ///
            /// Range 0x800 - 0x8FF attributes
            ///
            /// <summary>
            /// Key A for MIARE
            /// </summary>
            OSGIP_WRITE_MIFARE_STANDARD_KEY_A = 0x800,
            /// <summary>
            /// Key B for MIARE
            /// </summary>
            OSGIP_WRITE_MIFARE_STANDARD_KEY_B,
            /// <summary>
            /// Data to be written to block
            /// </summary>
            OSGIP_WRITE_MIFARE_STANDARD_WRITE_BLOCK_DATA,
            /// <summary>
            /// end of command
            /// </summary>
            OSGIP_WRITE_MIFARE_WRITE_END,
            /// <summary>
            /// Using Mifare Key Auto-Select Method (computed by CUPID-Matrix-Key)
            /// </summary>
            OSGIP_WRITE_MIFARE_STANDARD_WRITE_KEYAUTO,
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
                // The transaction ID arrives as raw bytes and is decoded at the size of the uint
                // field, 4 bytes.
                if ((int)eAttributeTypes.ATTRIBUTE_TRANSACTION_ID == ID) //0xf000 = Transacion ID
                {
                    byte[] byTransactionID = (byte[])oData;
                    object oValue = TransactionID;
                    DeSerialize(ref byTransactionID, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oValue);
                    TransactionID = Convert.ToUInt32(oValue);
                    bResult = true;
                }
                else if((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    // The 0xf0ff item-boundary marker snapshots the current fields only past index
                    // 1, and reports false because bResult is not set.
                    if(iIndex > 1)
                    {
                        AddToList();
                    }
                }
                else
                {
                    // Items are numbered from 1. The first attribute of the next item adds the
                    // item read so far to the list and clears the fields, so each list item
                    // carries the keys, block data and flags of its own item.
                    if (m_ReadItemIndex != 0 && iIndex != m_ReadItemIndex)
                    {
                        AddToList();
                        m_KeyA = null;
                        m_KeyB = null;
                        m_WriteBlockData = null;
                        m_WriteEnd = false;
                        m_bUseKeyAuto = false;
                    }
                    m_ReadItemIndex = iIndex;
                    switch ((eiDHSP_WriteMIFAREStandardAttributes)ID)
                    {
                        case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_KEY_A:
                            // This 6-byte array is replaced at once by the received array, so the
                            // key keeps whatever length arrived.
                            m_KeyA = new byte[6];
                            m_KeyA = (byte[])oData;
                            bResult = true;
                            break;
                        case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_KEY_B:
                            m_KeyB = new byte[6];
                            m_KeyB = (byte[])oData;
                            bResult = true;
                            break;
                        case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_WRITE_BLOCK_DATA:
                            byte[] byTemp = (byte[])oData;
                            m_WriteBlockData = new byte[byTemp.Length];
                            m_WriteBlockData = byTemp;
                            bResult = true;
                            break;
                        case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_WRITE_END:
                            m_WriteEnd = true;
                            bResult = true;
                            break;
                        case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_WRITE_KEYAUTO:
                            m_bUseKeyAuto = true;
                            bResult = true;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("iDHSP_WriteMIFAREStandard:MapFromAttributs failed: ", ex);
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

            try
            {
                // When iIndex is past the list end, the fields keep their last values and the
                // switch below emits those instead.
                if (m_BlockList != null && m_BlockList.Count > iIndex)
                {
                    BlockInfo blockInfo = m_BlockList[iIndex];

                    m_WriteBlockData = null;
                    if (null != blockInfo.m_WriteBlockData)
                    {
                        m_WriteBlockData = new byte[blockInfo.m_WriteBlockData.Length];
                        blockInfo.m_WriteBlockData.CopyTo(m_WriteBlockData, 0);

                        if (m_WriteBlockData.Length != 0)
                        {
                            // The first byte of the block data is taken as the block number; empty
                            // data leaves BlockNumber unchanged.
                            m_BlockNumber = m_WriteBlockData[0];
                        }
                    }

                    m_KeyA = null;
                    if (null != blockInfo.m_KeyA)
                    {
                        m_KeyA = new byte[blockInfo.m_KeyA.Length];
                        blockInfo.m_KeyA.CopyTo(m_KeyA, 0);
                    }

                    m_KeyB = null;
                    if (null != blockInfo.m_KeyB)
                    {
                        m_KeyB = new byte[blockInfo.m_KeyB.Length];
                        blockInfo.m_KeyB.CopyTo(m_KeyB, 0);
                    }

                    m_WriteEnd = blockInfo.m_WriteEnd;
                    m_bUseKeyAuto = blockInfo.m_bUseKeyAuto;
                }

                switch ((eiDHSP_WriteMIFAREStandardAttributes)ID)
                {
                    case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_KEY_A:
                        // A null or empty key sends nothing and returns false, so the attribute is
                        // left out of the message.
                        if (!object.Equals(m_KeyA, null))
                        {
                            if (m_KeyA.Length != 0)
                            {
                                oData = m_KeyA;
                                AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                                bResult = true;
                            }
                        }
                        break;
                    case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_KEY_B:
                        if (!object.Equals(m_KeyB, null))
                        {
                            if (m_KeyB.Length != 0)
                            {
                                oData = m_KeyB;
                                AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                                bResult = true;
                            }
                        }
                        break;
                    case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_WRITE_KEYAUTO:
                        if (m_bUseKeyAuto)
                        {
                            // With auto key selection, the fixed 6-byte marker is sent in place of
                            // a key value.
                            oData = m_ConstKeyAutoData;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            bResult = true;
                        }
                        break;
                    case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_STANDARD_WRITE_BLOCK_DATA:
                        if (!object.Equals(m_WriteBlockData, null))
                        {
                            if (m_WriteBlockData.Length != 0)
                            {
                                oData = m_WriteBlockData;
                                AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                                bResult = true;
                            }
                        }
                        break;
                    case eiDHSP_WriteMIFAREStandardAttributes.OSGIP_WRITE_MIFARE_WRITE_END:
                        if (m_WriteEnd)
                        {
                            // The end flag is sent as an attribute with no data; when the flag is
                            // false the attribute is left out.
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
                m_EventLog.LogError("iDHSP_WriteMIFAREStandard:MapToAttributs failed: ", ex);
            }

            return bResult;
        }

        [Serializable]
        public class BlockInfo
        {
            public byte[] m_WriteBlockData;
            public byte[] m_KeyA;
            public byte[] m_KeyB;
            public bool m_WriteEnd;
            public bool m_bUseKeyAuto;
        }

        /// <summary>
        /// The wrapper blocks adding or removing items, but the BlockInfo objects and their arrays
        /// can still be changed through it.
        /// </summary>
        public IList<BlockInfo> GetBlockList()
        {
            return m_BlockList.AsReadOnly();
        }
    }
}
