using System;
using System.Collections.Generic;
using System.IO;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Base of the encoder messages (ACS and ESG). Header after the message class: protocol
    /// version, priority and product type (one byte each), message sequence (uint), message time
    /// (uint seconds since 1970) and the encoder's 6-byte unique ID.
    /// </summary>
    [Serializable]
    public abstract class iDHSP : DHSP
    {
        public enum eProductTypwe
        {
            KESSET = 0,
            IPEncoder = 1
        }

        /// <summary>
        /// The attribute that carries the transaction ID.
        /// </summary>
        public const ushort OSGIP_MESSAGE_ATTRIBUTE_ID = 0xF000;

        private static readonly Dictionary<eEncoderMessageClass, Type> MessageTypes = new Dictionary<eEncoderMessageClass, Type>
        {
            { eEncoderMessageClass.EncoderConfiguration, typeof(iDHSP_EncoderConfiguration) },
            { eEncoderMessageClass.EncoderIdentify, typeof(iDHSP_EncoderIdentification) },
            { eEncoderMessageClass.ACSPropertyCode, typeof(iDHSP_ACSPropertyCode) },
            { eEncoderMessageClass.EncodeMIFAREExpress, typeof(iDHSP_EncodeMIFAREExpress) },
            { eEncoderMessageClass.ReadMIFAREExpress, typeof(iDHSP_ReadMIFAREExpress) },
            { eEncoderMessageClass.ReadMIFAREResult, typeof(iDHSP_ReadMIFAREResult) },
            { eEncoderMessageClass.ReadMIFAREStandard, typeof(iDHSP_ReadMIFAREStandard) },
            { eEncoderMessageClass.WriteMIFAREStandard, typeof(iDHSP_WriteMIFAREStandard) },
            { eEncoderMessageClass.TransactionStatus, typeof(iDHSP_TransactionStatus) },
            { eEncoderMessageClass.FirmwareUpdate, typeof(iDHSP_FirmwareUpdate) },
            { eEncoderMessageClass.MiscellaneousControl, typeof(iDHSP_MiscellaneousControl) },
            { eEncoderMessageClass.CancelPendingOps, typeof(iDHSP_CancelPendingOperation) },
            { eEncoderMessageClass.CreateCommissioningKey, typeof(iDHSP_CreateCommissioningKeycard) },
            { eEncoderMessageClass.AsyncMesgAckSuccess, typeof(iDHSP_ASyncMessageAckSuccess) },
            { eEncoderMessageClass.AsyncMesgAckError, typeof(iDHSP_ASyncMessageAckFailed) },
            { eEncoderMessageClass.AsyncMesgAckUnsupportedMesg, typeof(iDHSP_ASyncMessageAckUnsupported) },
            { eEncoderMessageClass.InternalDeviceStatusMesg, typeof(iDHSP_GatewayConnectionStatus) },
            { eEncoderMessageClass.ESSDeviceConfigMesg, typeof(iDHSP_ESSDeviceConfiguration) },
            { eEncoderMessageClass.ESSDBSyncMesg, typeof(iDHSP_ESSDeviceDBSyncMessage) },
            { eEncoderMessageClass.ESSEventMesg, typeof(iDHSP_ESSDeviceEventMessage) },
        };

        private readonly eEncoderMessageClass m_MessageClass;

        protected iDHSP(eEncoderMessageClass eMessageID)
        {
            m_MessageClass = eMessageID;
        }

        public eEncoderMessageClass MessageClass
        {
            get { return m_MessageClass; }
        }

        protected override ushort MessageClassID
        {
            get { return (ushort)m_MessageClass; }
        }

        public byte ProtocolVersion { get; set; }

        public byte Priority { get; set; }

        public eProductTypwe CurProductType { get; set; }

        public uint MessageSequence { get; set; }

        public byte[] EncoderUniqueID { get; set; } = new byte[6];

        /// <summary>
        /// Length of the frame last written or read.
        /// </summary>
        public uint TotalMsgLen { get; set; }

        /// <summary>
        /// The device takes the UTC time and offset rather than the local time.
        /// </summary>
        public bool SupportESSDeviceTimeSet { get; set; }

        protected static DateTime BuildTimestamp(uint uiSeconds)
        {
            return ConvertToDateTime(uiSeconds);
        }

        protected static uint BuildTimestamp(DateTime dtValue)
        {
            return ConvertDateTimeToZCL(dtValue);
        }

        protected override void WriteHeader(BinaryWriter w)
        {
            w.Write(ProtocolVersion);
            w.Write(Priority);
            w.Write((byte)CurProductType);
            w.Write(MessageSequence);
            w.Write(ConvertDateTimeToZCL(MessageTime));
            WriteFixed(w, EncoderUniqueID, 6);
        }

        protected override void ReadHeader(BinaryReader r)
        {
            ProtocolVersion = r.ReadByte();
            Priority = r.ReadByte();
            CurProductType = (eProductTypwe)r.ReadByte();
            MessageSequence = r.ReadUInt32();
            MessageTime = ConvertToDateTime(r.ReadUInt32());
            EncoderUniqueID = ReadFixed(r, 6);
        }

        public byte[] XSerialize(ref ushort AttributeCount, bool bEncrypt)
        {
            byte[] frame = BuildFrame(ref AttributeCount, bEncrypt);
            TotalMsgLen = (uint)frame.Length;
            return frame;
        }

        /// <summary>
        /// Builds the message that a frame holds. False for a frame that is short, out of sync,
        /// of another length than it says, of an unknown class or with a wrong CRC.
        /// </summary>
        public static bool XDeSerialize(byte[] RecvBuf, bool bUseEncryption, LogMessages log, ref ushort AttributeCount, ref iDHSP MsgObj)
        {
            iDHSP msg = ReadMessage(RecvBuf, bUseEncryption, log, ref AttributeCount,
                id => NewMessage<iDHSP, eEncoderMessageClass>(MessageTypes, (eEncoderMessageClass)id, log));
            if (msg == null)
                return false;
            msg.TotalMsgLen = (uint)RecvBuf.Length;
            MsgObj = msg;
            return true;
        }

        /// <summary>
        /// A new message of the class; false, with MsgObj untouched, for a class without one.
        /// </summary>
        public static bool CreateMessageClass(eEncoderMessageClass eMsg, LogMessages log, ref iDHSP MsgObj)
        {
            iDHSP msg = NewMessage<iDHSP, eEncoderMessageClass>(MessageTypes, eMsg, log);
            if (msg == null)
                return false;
            MsgObj = msg;
            return true;
        }
    }
}
