using System;
using System.Collections.Generic;
using System.IO;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Base of the lock and gateway event messages. Header after the message class: the gateway
    /// header, whose lifetime is the TTL in minutes.
    /// </summary>
    [Serializable]
    public abstract class eDHSP : GatewayDHSP
    {
        private static readonly Dictionary<eMessageClass, Type> MessageTypes = new Dictionary<eMessageClass, Type>
        {
            { eMessageClass.DeleteDevice, typeof(eDHSP_DeleteDevice) },
            { eMessageClass.ZigbeeFirmwareMiscControl, typeof(eDHSP_FirmwareUpgrade) },
            { eMessageClass.GatewayConnectionStatus, typeof(eDHSP_GatewayConnectionStatus) },
            { eMessageClass.GatewayRouterStatus, typeof(eDHSP_GatewayRouterStatus) },
            { eMessageClass.LockAudit, typeof(eDHSP_LockAudit) },
            { eMessageClass.LockConfig, typeof(eDHSP_LockConfig) },
            { eMessageClass.LockControl, typeof(eDHSP_LockControl) },
            { eMessageClass.LockEvent, typeof(eDHSP_LockEvent) },
            { eMessageClass.LockIdentification, typeof(eDHSP_LockIdentification) },
            { eMessageClass.RFState, typeof(eDHSP_LockRFState) },
            { eMessageClass.LockStatus, typeof(eDHSP_LockStatus) },
            { eMessageClass.LockUpdateProgress, typeof(eDHSP_LockUpdateProgress) },
            { eMessageClass.MessageDeliveryStatus, typeof(eDHSP_MessageDeliveryStatus) },
            { eMessageClass.MiscellaneousRequest, typeof(eDHSP_MiscellaneousRequest) },
            { eMessageClass.TestReport, typeof(eDHSP_TestReport) },
            { eMessageClass.TransactionResponse, typeof(eDHSP_TransactionResponse) },
            { eMessageClass.ZacRequest, typeof(eDHSP_ZACRequest) },
            { eMessageClass.ZigbeeNetworkTopology, typeof(eDHSP_ZigbeeNetworkTopology) },
        };

        private readonly eMessageClass m_MessageClass;

        protected eDHSP(eMessageClass eMessageID)
        {
            m_MessageClass = eMessageID;
        }

        public eMessageClass MessageClass
        {
            get { return m_MessageClass; }
        }

        protected override ushort MessageClassID
        {
            get { return (ushort)m_MessageClass; }
        }

        public byte MessageTTL
        {
            get { return Lifetime; }
            set { Lifetime = value; }
        }

        /// <summary>
        /// The gateway's MAC address, which is its unique ID.
        /// </summary>
        public byte[] GatewayMAC
        {
            get { return GatewayUniqueID; }
            set { GatewayUniqueID = value; }
        }

        public byte[] XSerialize(ref ushort AttributeCount, bool bEncrypt)
        {
            return BuildFrame(ref AttributeCount, bEncrypt);
        }

        /// <summary>
        /// Builds the message that a frame holds. False for a frame that is short, out of sync,
        /// of another length than it says, of an unknown class or with a wrong CRC.
        /// </summary>
        public static bool XDeSerialize(byte[] RecvBuf, bool bUseEncryption, LogMessages log, ref ushort AttributeCount, ref eDHSP MsgObj)
        {
            eDHSP msg = ReadMessage(RecvBuf, bUseEncryption, log, ref AttributeCount,
                id => NewMessage<eDHSP, eMessageClass>(MessageTypes, (eMessageClass)id, log));
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }

        public static bool CreateMessageClass(eMessageClass eMsg, LogMessages log, ref eDHSP MsgObj)
        {
            eDHSP msg = NewMessage<eDHSP, eMessageClass>(MessageTypes, eMsg, log);
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }
    }
}
