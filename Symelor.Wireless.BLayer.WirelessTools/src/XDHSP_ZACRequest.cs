/*
 * Holds the four values of a lock ZAC request: the ZAC code, the lock's status ID, its node ID and
 * the MAC bytes in ZigbeeMAC, each carried as its own attribute. MapFromAttributs decodes
 * whichever of these attributes arrive into the matching fields, and MapToAttributs reads those
 * fields back out one attribute ID at a time, with one item per message. Attributes that never
 * arrive leave their field at its default: zero for the numbers and null for the MAC.
 */
using System;
using System.Runtime.InteropServices;


namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_ZACRequest : XDHSP
    {

        public enum eZACRequestAttributes : int
        {
            /// <summary>
            /// IDs 0x3100 to 0x3103 select the fields; ESPIG_ZAC_NONE is also part of the array
            /// ClassAttributeEnumType returns.
            /// </summary>
            ESGIP_LOCK_ZAC_CODE = 0x3100,
            ESGIP_LOCK_STATUS_LOCK_ID = 0x3101,
            ESGIP_LOCK_NODEID = 0x3102,
            ESGIP_LOCK_ZMAC = 0x3103,
            ESPIG_ZAC_NONE = 0XFFFF
        }

        private UInt32 m_LockZACID;
        private UInt16 m_LockID;
        private UInt16 m_NodeID;
        /// <summary>
        /// Raw MAC bytes, stored by reference; neither the property nor decoding copies them.
        /// </summary>
        private Byte[] m_ZigbeeMAC;

        protected override Array ClassAttributeEnumType()
        {
            eZACRequestAttributes.ESPIG_ZAC_NONE.GetType();
            return Enum.GetValues(((Object)eZACRequestAttributes.ESPIG_ZAC_NONE).GetType());
        }

        public Byte[] ZigbeeMAC
        {
            get { return this.m_ZigbeeMAC; }
            set { this.m_ZigbeeMAC = value; }
        }

        public UInt16 NodeID
        {
            get { return this.m_NodeID; }
            set { this.m_NodeID = value; }
        }

        public UInt32 LockZACID
        {
            get { return this.m_LockZACID; } 
            set { this.m_LockZACID = value; }
        }

        public UInt16 LockID
        {
            get { return this.m_LockID; }
            set { this.m_LockID = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="eMessageID"> Message ID for this API </param>
        public XDHSP_ZACRequest(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Initialize members.
        /// Overridden from base class. Must be called by constructors .
        /// </summary>
        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Get number of message items in this class
        /// </summary>
        protected override int GetMessageItemCT()
        {
            // One request per message, so neither mapping method uses iIndex.
            return 1;
        }

        /// <summary>
        /// Function to mape Attribute Data into Class Members.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute Data</param>
        /// <param name="iIndex">Index within Attribute</param>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            // Unknown IDs match no case and return true with no field changed; a failed cast or
            // decode is logged and returns false.
            bool bRet = true;
            try
            {
                if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID)
                {
                    Byte[] Data = (byte[])oData;
                    object oTmp = this.TransactionID;
                    DeSerialize(ref Data, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTmp);
                    this.TransactionID = Convert.ToUInt32(oTmp);
                    bRet = true;
                }
                else
                    switch (ID)
                    {
                        case (UInt16)eZACRequestAttributes.ESGIP_LOCK_STATUS_LOCK_ID:
                            {
                                Byte[] Data = (byte[])oData;
                                object oTmp = this.LockID;
                                // Marshal.SizeOf gives a length of 2 bytes for the UInt16 lock and
                                // node IDs and 4 for the UInt32 ZAC code below.
                                DeSerialize(ref Data, Marshal.SizeOf(this.LockID), this.LockID.GetType(), ref oTmp);
                                this.LockID = Convert.ToUInt16(oTmp);
                                break;
                            }

                        case (UInt16)eZACRequestAttributes.ESGIP_LOCK_NODEID:
                            {
                                Byte[] Data = (Byte[])oData;
                                object oTmp = this.NodeID;
                                DeSerialize(ref Data, Marshal.SizeOf(this.NodeID), this.NodeID.GetType(), ref oTmp);
                                this.NodeID = Convert.ToUInt16(oTmp);
                                break;
                            }
                        case (UInt16)eZACRequestAttributes.ESGIP_LOCK_ZAC_CODE:
                            {
                                Byte[] Data = (Byte[])oData;
                                // The raw field seeds the temporary value. The setter then
                                // stores the decoded value unconverted.
                                object oTmp = this.m_LockZACID;
                                DeSerialize(ref Data, Marshal.SizeOf(this.m_LockZACID), this.m_LockZACID.GetType(), ref oTmp);
                                this.LockZACID = Convert.ToUInt32(oTmp);
                                break;
                            }
                        case (UInt16)eZACRequestAttributes.ESGIP_LOCK_ZMAC:
                            {
                                Byte[] Data = (byte[])oData;
                                // The MAC is kept as the very array passed in, with no length
                                // check, so later changes to that buffer show through ZigbeeMAC.
                                this.ZigbeeMAC = Data;
                                break;
                            }
                    }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_ZACRequest:MapFromAttributs failed: ", E);
            }
            return bRet;
        }

        /// <summary>
        /// Function to map Class memebers into Attribute.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute data</param>
        /// <param name="AType">Attribute Type</param>
        /// <param name="iIndex">Index within attribute</param>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRet = true;
            try
            {
                // Each ID returns its field with the attribute type of its width: 16-bit unsigned
                // for the two IDs, 32-bit for the ZAC code and an octet string for the MAC; any
                // other ID returns false.
                switch (ID)
                {
                    case (UInt16)eZACRequestAttributes.ESGIP_LOCK_STATUS_LOCK_ID:
                        {
                            oData = m_LockID;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        } break;
                    case (UInt16)eZACRequestAttributes.ESGIP_LOCK_NODEID:
                        {
                            oData = m_NodeID;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        } break;
                    case (UInt16)eZACRequestAttributes.ESGIP_LOCK_ZAC_CODE:
                        {
                            oData = LockZACID;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        } break;
                    case (UInt16)eZACRequestAttributes.ESGIP_LOCK_ZMAC:
                        {
                            // The stored array is returned as is, so a MAC that was never decoded
                            // or set leaves oData null with the octet string type.
                            oData = ZigbeeMAC;
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        } break;
                    default:
                        {
                            bRet = false;
                        } break;
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_ZACRequest:MapToAttributs failed: ", E);
            }

            return bRet;
        }
    }
}
