/*
 * Holds one ZigBee network command (open for joining, close, destroy or change channel) and maps
 * it to and from a single numbered attribute. Each command method sets the flag fields and
 * eAttributeSelected together, so the last call decides which attribute is sent. MapToAttributs
 * answers only for the selected ID and sends the matching field as an 8-bit value.
 * MapFromAttributs decodes a received attribute by calling those same command methods, so the
 * fields end up as if the method had been called locally.
 */
using System;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Data.SqlClient;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    // controls the ZigBee network (join, destroy, channel)
    [Serializable()]
    public class XDHSP_ZigBeeNetworkControl : XDHSP
    {

        public enum eZigBeeNetworkControlAttributes : int
        {
            ESGIP_ZB_NETWORK_JOIN_ON = 0x200,
            ESGIP_ZB_NETWORK_JOIN_OFF = 0x201,
            ESGIP_ZB_NETWORK_DESTROY = 0x202,
            ESGIP_ZB_NETWORK_CHANGE_CHANNEL = 0x203,

            ESGIP_ZB_NETWORK_NONE = 0x000,
        }

        /// <summary>
        /// The channel used until ChangeZigbeeChannel or a received CHANGE_CHANNEL sets another.
        /// New values are stored without a range check.
        /// </summary>
        const byte DEFAULT_ZIGBEE_CHANNEL = 11;
        byte m_ZigbeeChannel = DEFAULT_ZIGBEE_CHANNEL;
        public byte ZigbeeChannel
        {
            get { return m_ZigbeeChannel; }
            set { m_ZigbeeChannel = value; }
        }


        /// <summary>
        /// Join duration byte. It is 0 whenever the network is not open for joining.
        /// </summary>
        byte m_JoinON;

        bool m_JoinOFF;
        bool m_DestroyDown;
        /// <summary>
        /// Which command is held. Init sets it to NONE, which matches no command ID in
        /// MapToAttributs.
        /// </summary>
        eZigBeeNetworkControlAttributes m_eAttributeSelected;
        
        private byte TurnOnLockDiscovery
        {
            get { return m_JoinON; }
            set { m_JoinON = value; }

        }

        private bool TurnOffLockDiscovery
        {
            get { return m_JoinOFF; }
            set { m_JoinOFF = value; }
        }

        private bool DestroyZigbeeNetwork
        {
            get { return m_DestroyDown; }
            set { m_DestroyDown = value; }
        }
        private eZigBeeNetworkControlAttributes eAttributeSelected
        {
            get { return m_eAttributeSelected; }
            set { m_eAttributeSelected = value; }
        }

        /// <summary>
        /// Enum.GetValues returns the members sorted by value: NONE (0), then 0x200 to 0x203.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            eZigBeeNetworkControlAttributes eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_DESTROY;
            return Enum.GetValues(eAttributeSelected.GetType());
        }

        public XDHSP_ZigBeeNetworkControl(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Resets to a closed network: not destroyed, join off, duration 0, and no command
        /// selected. The channel is not reset here.
        /// </summary>
        protected override void Init()
        {
            base.Init();
            DestroyZigbeeNetwork = false;
            TurnOffLockDiscovery = true;
            TurnOnLockDiscovery = 0;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_NONE;

        }

        /// <summary>
        /// This is the only method that sets a nonzero duration. The value is stored as given, with
        /// no limit.
        /// </summary>
        public void OpenZigbeeNetwork(byte bDuration)
        {
            DestroyZigbeeNetwork = false;
            TurnOffLockDiscovery = false;
            TurnOnLockDiscovery = bDuration;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_ON;
        }

        /// <summary>
        /// DestroyNetwork and RemoveZigbeeNetwork both select DESTROY and differ only in the
        /// join-off flag: true here, false there. The outgoing DESTROY value is the destroy flag,
        /// which both set true.
        /// </summary>
        public void DestroyNetwork()
        {
            DestroyZigbeeNetwork = true;
            TurnOffLockDiscovery = true;
            TurnOnLockDiscovery = 0;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_DESTROY;
        }

        public byte MinutesDuration
        {
            get { return TurnOnLockDiscovery; }
        }

        public eZigBeeNetworkControlAttributes AttributeSelected
        {
            get { return eAttributeSelected; }

        }

        public void CloseZigbeeNetwork()
        {
            DestroyZigbeeNetwork = false;
            TurnOffLockDiscovery = true;
            TurnOnLockDiscovery = 0;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_OFF;

        }

        /// <summary>
        /// This is the method called when a DESTROY attribute is received.
        /// </summary>
        public void RemoveZigbeeNetwork()
        {
            DestroyZigbeeNetwork = true;
            TurnOffLockDiscovery = false;
            TurnOnLockDiscovery = 0;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_DESTROY;
        }

        /// <summary>
        /// Only the channel and the selector change; flags left by an earlier command stay as they
        /// were.
        /// </summary>
        public void ChangeZigbeeChannel(byte channel)
        {
            ZigbeeChannel = channel;
            eAttributeSelected = eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_CHANGE_CHANNEL;
        }

        protected override int GetMessageItemCT()
        {
            return 1;   // 1 Item, 1 Attribut
        }

        /// <summary>
        /// The result starts true, so unknown IDs return true. An exception, such as a payload that
        /// is not a byte array, returns false and is logged.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, Object oData, ushort iIndex)
        {
            bool bMapCompleted = true;
            try
            {
                // Convert Transaction ID
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] btTransData = (byte[])oData;
                    object oTransactionID = TransactionID;
                    DeSerialize(ref btTransData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransactionID);
                    TransactionID = Convert.ToUInt32(oTransactionID);

                    bMapCompleted = true;
                }
                else
                {
                    switch ((eZigBeeNetworkControlAttributes)ID)
                    {
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_DESTROY:
                            // DESTROY and JOIN_OFF carry no value to read. oData is ignored, and
                            // the command method sets all the fields.
                            RemoveZigbeeNetwork();
                            break;
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_OFF:
                            CloseZigbeeNetwork();
                            break;
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_ON:
                            {
                                byte[] btDuration = (byte[])oData;
                                object oDuration = TurnOnLockDiscovery;
                                // One byte is read, matching the duration field's size, and passed
                                // to OpenZigbeeNetwork.
                                DeSerialize(ref btDuration, Marshal.SizeOf(TurnOnLockDiscovery), TurnOnLockDiscovery.GetType(), ref oDuration);
                                OpenZigbeeNetwork(Convert.ToByte(oDuration));
                            }
                            break;
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_CHANGE_CHANNEL:
                            {
                                byte[] btChannel = (byte[])oData;
                                object oChannel = ZigbeeChannel;
                                DeSerialize(ref btChannel, Marshal.SizeOf(ZigbeeChannel), ZigbeeChannel.GetType(), ref oChannel);
                                ChangeZigbeeChannel(Convert.ToByte(oChannel));
                            }
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_ZigBeeNetworkControl:MapFromAttributs failed:", exp);
            }
            return bMapCompleted;
        }

        /// <summary>
        /// Only the selected attribute ID is answered; any other ID returns false. Every value goes
        /// out typed INT8U, with the two flags as boxed bools.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref Object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bMapCompleted = true;
            try
            {
                if ((ushort)eAttributeSelected == ID)
                {
                    switch (eAttributeSelected)
                    {
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_DESTROY:
                            {
                                // Both destroy methods set this flag true.
                                oData = DestroyZigbeeNetwork;
                                AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_OFF:
                            {
                                // Always true when JOIN_OFF is selected, because
                                // CloseZigbeeNetwork is the only method that selects it, and it
                                // also sets this flag.
                                oData = TurnOffLockDiscovery;
                                AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_JOIN_ON:
                            {
                                // The duration given to OpenZigbeeNetwork.
                                oData = TurnOnLockDiscovery;
                                AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eZigBeeNetworkControlAttributes.ESGIP_ZB_NETWORK_CHANGE_CHANNEL:
                            {
                                oData = ZigbeeChannel;
                                AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                                break;
                            }
                        default:
                            break;
                    }
                }
                else
                {
                    bMapCompleted = false;
                }
            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_ZigBeeNetworkControl:MapToAttributs failed: ", exp);
            }
            return bMapCompleted;
        }
    }
}
