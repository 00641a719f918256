/*
 * Carries the RF state of one lock, a one-byte state value and a 16-bit lock ID, in the attribute
 * message format of its XDHSP base. MapFromAttributs deserializes the transaction ID and the two
 * attributes into the fields, and MapToAttributs returns them with their attribute types. Neither
 * method uses the item index, since the message holds one item. Unknown IDs are ignored on receive
 * but make MapToAttributs return false.
 */
using System;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;
namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_LockRFState : XDHSP
    {
        /// <summary>
        /// Identification Session-Lock-RF State Attribute Definition
        /// </summary>
        public enum eLockRFStateAttributs
        {
            /// <summary>
            /// Wire IDs of the two attributes; ESGIP_TRANSNONE matches no case in either mapping
            /// method.
            /// </summary>
            LOCKID                     = 0x2900,
            LOCK_ONLINE                = 0x2901,
            ESGIP_TRANSNONE                 = 0xFFFF  // no data
        }
        /// <summary>
        /// Lock RF states
        /// </summary>
        public enum eLockRFState
        {
            /// <summary>
            /// Possible state values. LockRFState stores a byte rather than this enum, so a
            /// received value outside these four is kept as it is.
            /// </summary>
            [StringValue("Offline")]
            OFFLINE                   = 0,
            [StringValue("Online")]
            ONLINE                    = 1,
            [StringValue("Deleted")]
            DELETE                    = 2,
            [StringValue("Undefined")]
            UNDEFINED                 = 99,
        }

        
        private byte           m_LockRFState= 0;
        private ushort            m_DeviceID   = 0;  //Unique Lock ID, set to 0 before first update

        /// <summary>
        /// Lock RF state
        /// </summary>
        public byte LockRFState
        {
            get { return m_LockRFState; }
            set { m_LockRFState = value; }
        }
        /// <summary>
        /// Lock Identification
        /// </summary>
        public ushort LockID
        {
            get { return m_DeviceID; }
            set { m_DeviceID = value; }
        }

        /// <summary>
        /// Constructor 
        /// </summary>
        /// <param name="eMessageID">eMessageClass</param>
        public XDHSP_LockRFState(eMessageClass eMessageID) : base(eMessageID)
        {
            Init();
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Returns the Item count of a message
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;       //always one Lock connected to a node id
        }

        /// <summary>
        /// Message Protocol de-serializes the message and map to member values
        /// </summary>
        /// <param name="ID">Attribut ID</param>
        /// <param name="oData">Data</param>
        /// <param name="iIndex">Attribut Index</param>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bStatus = true;

            try
            {
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    // Reads 4 bytes, the size of the uint transaction ID.
                    byte[] Data = (byte[])oData;
                    object oTemp = TransactionID;
                    DeSerialize(ref Data, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);
                    bStatus = true;
                }
                else
                {
                    switch ((eLockRFStateAttributs)ID)
                    {
                        case eLockRFStateAttributs.LOCK_ONLINE:
                            {
                                byte[] Data = (byte[])oData;
                                object oTemp = LockRFState;
                                // Reads Marshal.SizeOf of a byte, 1 byte; the raw value is stored
                                // without being checked against eLockRFState.
                                DeSerialize(ref Data, Marshal.SizeOf(LockRFState), LockRFState.GetType(), ref oTemp);
                                LockRFState = Convert.ToByte(oTemp);
                            }
                            break;
                        case eLockRFStateAttributs.LOCKID:
                            {
                                byte[] Data = (byte[])oData;
                                object oTemp = LockID;
                                // Reads 2 bytes into LockID, which sets m_DeviceID.
                                DeSerialize(ref Data, Marshal.SizeOf(LockID), LockID.GetType(), ref oTemp);
                                LockID = Convert.ToUInt16(oTemp);
                            }
                            break;
                        // Other IDs are ignored and still return true.
                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockRFState:MapFromAttributs failed: ", ex);
            }
            return bStatus;
        }

        /// <summary>
        /// Message protocol serializes the message and map to member values
        /// </summary>
        /// <param name="ID">Attribut ID</param>
        /// <param name="oData">Data</param>
        /// <param name="AType">Attribut Type</param>
        /// <param name="iIndex">Attribut Index</param>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bStatus = true;
            try
            {
                // Types follow the field sizes: INT8U for the one-byte state and INT16U for the
                // lock ID. Any other ID, including ESGIP_TRANSNONE, returns false and leaves oData
                // unchanged.
                switch ((eLockRFStateAttributs)ID)
                {
                    case eLockRFStateAttributs.LOCK_ONLINE:
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        oData = (object)this.LockRFState;
                        break;
                    case eLockRFStateAttributs.LOCKID:
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        oData = (object)this.LockID;
                        break;

                    default:
                        bStatus = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                bStatus = false;
                m_EventLog.LogError("XDHSP_LockRFState:MapToAttributs failed: ", ex);
            }
            return bStatus;
        }

        /// <summary>
        /// Set/Get the  attributs
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            // ESGIP_TRANSNONE is used only for its type; GetValues returns all three IDs,
            // including 0xFFFF.
            eLockRFStateAttributs eEnum = eLockRFStateAttributs.ESGIP_TRANSNONE;
            return System.Enum.GetValues(eEnum.GetType());
        }

       
    }
}
