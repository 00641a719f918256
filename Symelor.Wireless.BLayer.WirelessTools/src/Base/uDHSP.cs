using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Base of the multi-segment gateway protocol messages. Header after the message class: the
    /// gateway header, whose lifetime is the expiry in minutes, the extended header and the
    /// wireless technology (one byte).
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class uDHSP : ExtendedGatewayDHSP
    {
        private static readonly Dictionary<eMultiSegmentMessageClass, Type> MessageTypes = new Dictionary<eMultiSegmentMessageClass, Type>
        {
            { eMultiSegmentMessageClass.Gateway_Configuration, typeof(uDHSP_GatewayConfiguration) },
            { eMultiSegmentMessageClass.Gateway_Control, typeof(uDHSP_GatewayControl) },
            { eMultiSegmentMessageClass.Gateway_Identification, typeof(uDHSP_GatewayRouterIdentification) },
            { eMultiSegmentMessageClass.Lock_Identification, typeof(uDHSP_LockIdentification) },
        };

        private eMultiSegmentMessageClass m_MessageClass;
        private eWirelessTechnology m_WirelessTechnology;

        protected uDHSP(eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech)
        {
            m_MessageClass = eMessageID;
            m_WirelessTechnology = eWTech;
        }

        protected virtual void Init(eWirelessTechnology eWTech)
        {
            m_WirelessTechnology = eWTech;
        }

        protected override ushort MessageClassID
        {
            get { return (ushort)m_MessageClass; }
        }

        public eMultiSegmentMessageClass MessageClass
        {
            get { return m_MessageClass; }
        }

        public eWirelessTechnology WirelessTechnology
        {
            get { return m_WirelessTechnology; }
        }

        /// <summary>
        /// Zigbee node ID of the device the message is about.
        /// </summary>
        public ushort NodeID { get; set; }

        /// <summary>
        /// Minutes the message stays valid.
        /// </summary>
        public byte MessageExpiry
        {
            get { return Lifetime; }
            set { Lifetime = value; }
        }

        protected override void WriteHeader(BinaryWriter w)
        {
            base.WriteHeader(w);
            w.Write((byte)m_WirelessTechnology);
        }

        protected override void ReadHeader(BinaryReader r)
        {
            base.ReadHeader(r);
            r.ReadByte(); // the technology, read before the message was made
        }

        public byte[] XSerialize(ref ushort AttributeCount, bool bEncrypt)
        {
            return BuildFrame(ref AttributeCount, bEncrypt);
        }

        /// <summary>
        /// Builds the message that a frame holds, made for the technology that the frame names.
        /// False for a frame that is short, out of sync, of another length than it says, of an
        /// unknown class or with a wrong CRC.
        /// </summary>
        public static bool XDeSerialize(byte[] RecvBuf, bool bUseEncryption, LogMessages log, ref ushort AttributeCount, ref uDHSP MsgObj)
        {
            uDHSP msg = ReadMessage(RecvBuf, bUseEncryption, log, ref AttributeCount,
                id => NewMessage<uDHSP, eMultiSegmentMessageClass>(MessageTypes, (eMultiSegmentMessageClass)id, log, TechnologyOf(RecvBuf)));
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }

        private static eWirelessTechnology TechnologyOf(byte[] frame)
        {
            const int at = FramePrefixSize + 2 + GatewayHeaderSize + ExtendedHeaderSize;
            return frame.Length > at ? (eWirelessTechnology)frame[at] : eWirelessTechnology.EPlex;
        }

        public static bool CreateMessageClass(eMultiSegmentMessageClass eMsg, eWirelessTechnology eWTech, LogMessages log, ref uDHSP MsgObj)
        {
            uDHSP msg = NewMessage<uDHSP, eMultiSegmentMessageClass>(MessageTypes, eMsg, log, eWTech);
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }
    }
}
