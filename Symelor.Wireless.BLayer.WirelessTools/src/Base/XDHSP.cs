using System;
using System.Collections.Generic;
using System.IO;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Base of the legacy gateway protocol messages. Header after the message class: the gateway
    /// header, whose lifetime is the TTL in minutes, and the extended header.
    /// </summary>
    [Serializable]
    public abstract class XDHSP : ExtendedGatewayDHSP
    {
        /// <summary>
        /// Bytes from the start of a frame to the end of the gateway header.
        /// </summary>
        public const int M_XDHSP_HEADER_SIZE = FramePrefixSize + 2 + GatewayHeaderSize;

        /// <summary>
        /// Bytes of the extended header that follows.
        /// </summary>
        public const int M_XDHSP_HEADER_SIZE_EXTENDED = ExtendedHeaderSize;

        private static readonly Dictionary<eMessageClass, Type> MessageTypes = new Dictionary<eMessageClass, Type>
        {
            { eMessageClass.GatewayConfiguration, typeof(XDHSP_GatewayConfiguration) },
            { eMessageClass.StatusRequest, typeof(XDHSP_StatusRequest) },
            { eMessageClass.ZigBeeNetworkControl, typeof(XDHSP_ZigBeeNetworkControl) },
            { eMessageClass.ZigbeeFirmwareMiscControl, typeof(XDHSP_FirmwareUpgrade) },
            { eMessageClass.LockConfig, typeof(XDHSP_LockConfig) },
            { eMessageClass.LockControl, typeof(XDHSP_LockControl) },
            { eMessageClass.GatewayRouterIdentification, typeof(XDHSP_GatewayRouterIdentification) },
            { eMessageClass.ZigbeeNetworkTopology, typeof(XDHSP_ZigbeeNetworkTopology) },
            { eMessageClass.LockIdentification, typeof(XDHSP_LockIdentification) },
            { eMessageClass.LockUpdateProgress, typeof(XDHSP_LockUpdateProgress) },
            { eMessageClass.MiscellaneousRequest, typeof(XDHSP_MiscellaneousRequest) },
            { eMessageClass.TransactionResponse, typeof(XDHSP_TransactionResponse) },
            { eMessageClass.RFState, typeof(XDHSP_LockRFState) },
            { eMessageClass.LockStatus, typeof(XDHSP_LockStatus) },
            { eMessageClass.ZacRequest, typeof(XDHSP_ZACRequest) },
            { eMessageClass.VIPMessageCommand, typeof(XDHSP_MessengerVIPCommand) },
            { eMessageClass.VIPMessageEvent, typeof(XDHSP_MessengerVIPEvent) },
            { eMessageClass.MessageDeliveryStatus, typeof(XDHSP_MessageDeliveryStatus) },
        };

        private readonly eMessageClass m_MessageClass;
        private eWirelessTechnology m_WirelessTechnology;

        protected XDHSP(eMessageClass eMessageID)
        {
            m_MessageClass = eMessageID;
        }

        protected XDHSP(eMessageClass eMessageID, eWirelessTechnology eWTech)
            : this(eMessageID)
        {
            m_WirelessTechnology = eWTech;
        }

        public eMessageClass MessageClass
        {
            get { return m_MessageClass; }
        }

        public eWirelessTechnology WirelessTechnology
        {
            get { return m_WirelessTechnology; }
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
        /// The message's own view of DHSP.ConvertToDateTime.
        /// </summary>
        protected new DateTime ConvertToDateTime(uint uiSeconds)
        {
            return DHSP.ConvertToDateTime(uiSeconds);
        }

        protected new uint ConvertDateTimeToZCL(DateTime dtValue)
        {
            return DHSP.ConvertDateTimeToZCL(dtValue);
        }

        /// <summary>
        /// A door list as a bit map: bit n (byte n / 8, least significant bit first) stands for
        /// device n.
        /// </summary>
        [Serializable]
        protected class CDeviceMap
        {
            public byte[] DeviceListMap = new byte[0];
        }

        protected CDeviceMap m_DeviceMap = new CDeviceMap();

        /// <summary>
        /// The devices a broadcast goes to.
        /// </summary>
        public List<ushort> BroadcastDeviceList { get; set; } = new List<ushort>();

        protected bool IsBroadcastListPopulated()
        {
            return BroadcastDeviceList != null && BroadcastDeviceList.Count > 0;
        }

        protected void MapBroadcastDeviceList()
        {
            int max = 0;
            foreach (ushort id in BroadcastDeviceList)
                max = Math.Max(max, id);
            byte[] map = new byte[max / 8 + 1];
            foreach (ushort id in BroadcastDeviceList)
                map[id / 8] |= (byte)(1 << (id % 8));
            m_DeviceMap.DeviceListMap = map;
        }

        protected void MapFromDeviceListMap()
        {
            List<ushort> list = new List<ushort>();
            for (int i = 0; i < m_DeviceMap.DeviceListMap.Length * 8; i++)
            {
                if ((m_DeviceMap.DeviceListMap[i / 8] & (1 << (i % 8))) != 0)
                    list.Add((ushort)i);
            }
            BroadcastDeviceList = list;
        }

        public byte[] XSerialize(out ushort AttributeCount, bool bEncrypt)
        {
            AttributeCount = 0;
            return BuildFrame(ref AttributeCount, bEncrypt);
        }

        /// <summary>
        /// Builds the message that a frame holds. False, with MsgObj null, for a frame that is
        /// short, out of sync, of another length than it says, of an unknown class or with a wrong
        /// CRC.
        /// </summary>
        public static bool XDeSerialize(byte[] RecvBuf, bool bUseEncryption, LogMessages log, out ushort AttributeCount, out XDHSP MsgObj)
        {
            AttributeCount = 0;
            MsgObj = ReadMessage(RecvBuf, bUseEncryption, log, ref AttributeCount,
                id => NewMessage<XDHSP, eMessageClass>(MessageTypes, (eMessageClass)id, log));
            return MsgObj != null;
        }

        public static bool CreateMessageClass(eMessageClass eMsg, LogMessages log, ref XDHSP MsgObj)
        {
            XDHSP msg = NewMessage<XDHSP, eMessageClass>(MessageTypes, eMsg, log);
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }
    }
}
