/*
 * Holds a lock access-control request (a 32-bit code, a 16-bit node ID and a MAC byte array) and
 * converts it to and from attribute IDs for the eDHSP base message. On parse, the transaction-ID
 * attribute from eMessage_eDHSP is checked first and stored in the inherited TransactionID, and
 * every other ID is matched against eZACRequestAttributes. On build, only the three lock
 * attributes are produced, each with its wire type, and the message counts as a single item.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /*
     * eDHSP_ZACRequest : Lock Zigbee Access Control 
      */


    [Serializable]
    public class eDHSP_ZACRequest: eDHSP
    {
        #region eZDLockAttributes Enum definition
        public enum eZACRequestAttributes
        {
            OSGIP_LOCK_ZAC_CODE = 0x3100,       //12544
            OSGIP_LOCK_NODEID = 0x3101,         //12545            
            OSGIP_LOCK_ZMAC = 0x3102,           //12546
            ESPIG_ZAC_NONE = 0xFFFF
        }
        #endregion
       
        #region protected member Variables

        private UInt32 m_LockZACID;
        private UInt16 m_NodeID;
        /// <summary>
        /// Stays null until a MAC attribute is parsed or the property is set, so building
        /// OSGIP_LOCK_ZMAC before then sets oData to null.
        /// </summary>
        private byte[] m_ZigbeeMAC;
        #endregion

        #region public Properties
        /// <summary>
        /// Returns all four values of eZACRequestAttributes, the sentinel included.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eZACRequestAttributes eEnum = eZACRequestAttributes.ESPIG_ZAC_NONE;
            return Enum.GetValues(eEnum.GetType());
        }

        public Byte[] ZigbeeMAC
        {
            get { return m_ZigbeeMAC; }
            set { m_ZigbeeMAC = value; }
        }

        public UInt16 NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }
        public UInt32 LockZACID
        {
            get { return m_LockZACID; }
            set { m_LockZACID = value; }
        }

        #endregion
        #region Construction
        public eDHSP_ZACRequest(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
            return;
        }
        protected override void Init()
        {
            base.Init();
            return;
        }

        #endregion
        #region private Member Functions
        protected override Int32 GetMessageItemCT()
        {
            return 1; ;
        }
        

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bSt = true;
            try
            {
                // Tested before the class enum because this ID comes from eMessage_eDHSP rather
                // than eZACRequestAttributes.
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    byte[] TRANSbyteArray = new byte[0];
                    TRANSbyteArray = (byte[])oData;
                    object TransID = TransactionID;


                    // Reads Marshal.SizeOf of the boxed TransactionID worth of bytes into TransID,
                    // which then replaces the inherited property.
                    DeSerialize(ref TRANSbyteArray, Marshal.SizeOf(TransactionID),
                        TransactionID.GetType(), ref TransID);
                    TransactionID = Convert.ToUInt32(TransID);

                    bSt = true;
                   
                }
                else
                {
                    eZACRequestAttributes eAttri = (eZACRequestAttributes)ID;

                    switch (eAttri)

                    {
                        case eZACRequestAttributes.OSGIP_LOCK_ZAC_CODE:
                            byte[] LOCbyteArray = new byte[0];
                            LOCbyteArray = (byte[])oData;
                            // This local object shadows the LockZACID property, which is why the
                            // store below needs this.; the boxed UInt32 makes Marshal.SizeOf give
                            // 4, so four bytes are read.
                            object LockZACID = this.LockZACID;
                            

                            DeSerialize(ref LOCbyteArray, Marshal.SizeOf(LockZACID),
                                LockZACID.GetType(), ref LockZACID);
                            this.LockZACID = Convert.ToUInt32(LockZACID);
                            break;
                            
                        case eZACRequestAttributes.OSGIP_LOCK_NODEID:
                            byte[] NODbyteArray = new byte[0];
                            NODbyteArray = (byte[])oData;
                            // Same pattern with a shadowing local: the boxed UInt16 gives a size
                            // of 2, so two bytes are read.
                            object NodeID = this.NodeID;

                            DeSerialize(ref NODbyteArray, Marshal.SizeOf(NodeID),
                                NodeID.GetType(), ref NodeID);
                            this.NodeID = Convert.ToUInt16(NodeID);
                            break;
                           
                        case eZACRequestAttributes.OSGIP_LOCK_ZMAC:
                            byte[] ZMACArray = new byte[0];
                            ZMACArray = (byte[])oData;
                            // Keeps the caller's array itself, and no length check is made, so a
                            // MAC of any size is accepted.
                            this.ZigbeeMAC = ZMACArray;
                            break;
                        default:
                            // Unrecognised IDs are skipped, and the call still returns true.
                            break;
                    }
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                // A payload that is not a byte array ends here; the caller sees false, and the
                // property being parsed keeps its old value.
                m_EventLog.LogError("eDHSP_ZACRequest:MapFromAttributs failed: ", ex);
            }

            return bSt;
        }

        protected override bool MapToAttributs(ushort ID, ref object oData, 
            ref eAttributeTypes AType, ushort iIndex)
        {
            bool bSt = true;
            try
            {
                eZACRequestAttributes eAttri = (eZACRequestAttributes)ID;

                switch (eAttri)

                {
                    case eZACRequestAttributes.OSGIP_LOCK_ZAC_CODE:
                        
                        oData = LockZACID; 
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eZACRequestAttributes.OSGIP_LOCK_NODEID:
                        oData = NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                       
                    case eZACRequestAttributes.OSGIP_LOCK_ZMAC:
                        oData = ZigbeeMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    default:
                        // Any ID outside the three lock attributes, ESPIG_ZAC_NONE included,
                        // leaves oData and AType unset and returns false; the builder has no
                        // transaction-ID case.
                        bSt = false;
                        break;
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                m_EventLog.LogError("eDHSP_ZACRequest:MapToAttributs failed: ", ex);
            }
            return bSt;
        }
        #endregion
    }
}
