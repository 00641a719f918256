/*
 * Defines the message a gateway sends to delete a device, carrying a lock serial number, a node ID
 * and a transaction ID as numbered attributes. The base eDHSP drives the conversion and calls into
 * it: MapFromAttributs fills the fields from received attribute bytes, and MapToAttributs hands
 * them out with their wire types for sending. Unknown attribute IDs are reported by returning
 * false, and any exception is logged and also returns false.
 */
using System;
using System.Runtime.Serialization.Formatters.Binary;
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region eDHSP_DeleteDevice - this message is used by gateway to delete a Type or all types of devices
    [Serializable]
    public class eDHSP_DeleteDevice : eDHSP
    {
        /// <summary>
        /// Attribute IDs as carried on the wire; the ID read from a message is cast directly to
        /// this enum.
        /// </summary>
        public enum eDeleteDeviceAttributes
        {
            OSGIP_DELETE_DEVICE_LOCK_SERIALNO = 0x0700,
            OSGIP_DELETE_DEVICE_NODE_ID = 0x0701,
            OSGIP_DELETE_DEVICE_TRANS_ID = 0xF000,			// Transaction ID attribute, 4 bytes

        };

        #region data members


        byte[] m_LockSerialNumber;

        public byte[] IdentLockSerialNumber
        {
            get
            {
                return m_LockSerialNumber;
            }
            set
            {
                m_LockSerialNumber = value;
            }
        }

        private ushort m_NodeID;

        public ushort NodeID
        {
            get
            {
                return m_NodeID;
            }
            set
            {
                m_NodeID = value;
            }
        }

        #endregion

        public eDHSP_DeleteDevice(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Returns all three attribute IDs, including the transaction ID.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            eDeleteDeviceAttributes test = new eDeleteDeviceAttributes();
            return Enum.GetValues(test.GetType());
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Fixed at one item for this message.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            return 1;
        }

        /// <summary>
        /// Turns one received attribute into a field. It returns true when the ID is recognised and
        /// decoded, and false for an unknown ID or when decoding throws. A wrong payload type, such
        /// as oData not being byte[], throws an invalid cast that the catch logs.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool ret = true;

            try
            {
                // The transaction ID is checked before the switch and decoded with the size of the
                // current TransactionID value's type. The comment on the enum puts that size at 4
                // bytes.
                if (ID == (ushort)eDeleteDeviceAttributes.OSGIP_DELETE_DEVICE_TRANS_ID)
                {
                    byte[] recv = (byte[])oData;
                    object o;
                    o = TransactionID;
                    eDHSP.DeSerialize(ref recv, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);
                    ret = true;
                }
                else
                {
                    switch ((eDeleteDeviceAttributes)ID)
                    {
                        case eDeleteDeviceAttributes.OSGIP_DELETE_DEVICE_LOCK_SERIALNO:
                            {
                                // The received array is kept exactly as given, whatever its
                                // length.
                                IdentLockSerialNumber = new byte[5];
                                IdentLockSerialNumber = (byte[])oData;
                                break;
                            }
                        case eDeleteDeviceAttributes.OSGIP_DELETE_DEVICE_NODE_ID:
                            {
                                // Marshal.SizeOf of a ushort is 2, so two bytes are decoded and
                                // converted back to ushort.
                                byte[] recv = (byte[])oData;
                                object o = NodeID;
                                eDHSP.DeSerialize(ref recv, Marshal.SizeOf(NodeID), NodeID.GetType(), ref o);
                                NodeID = Convert.ToUInt16(o);
                                break;
                            }
                        default:
                            {
                                ret = false;
                            }
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                // A failed conversion may leave some fields already updated from earlier
                // attributes.
                ret = false;
                m_EventLog.LogError("eDHSP_DeleteDevice:MapFromAttributs failed: ", e);
            }
            return ret;
        }

        /// <summary>
        /// Supplies one field and its wire type for sending. The transaction ID is not handled
        /// here, so asking for it falls to the default case and returns false.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool ret = true;
            try
            {
                switch ((eDeleteDeviceAttributes)ID)
                {
                    case eDeleteDeviceAttributes.OSGIP_DELETE_DEVICE_LOCK_SERIALNO:
                        {
                            oData = IdentLockSerialNumber;
                            // Sent as an octet string, so its length is the length of the stored
                            // array.
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            break;
                        }
                    case eDeleteDeviceAttributes.OSGIP_DELETE_DEVICE_NODE_ID:
                        {
                            oData = NodeID;
                            // Sent as an unsigned 16-bit value, matching the two bytes that
                            // MapFromAttributs decodes.
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                            break;
                        }
                    default:
                        {
                            ret = false;
                            break;
                        }
                }
            }
            catch (Exception e)
            {
                ret = false;
                m_EventLog.LogError("eDHSP_DeleteDevice:MapToAttributs failed: ", e);
            }
            return ret;
        }
    }
    #endregion
}
