using System;
using System.IO;
using System.Runtime.Serialization;
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The gateway header that the eDHSP, XDHSP and uDHSP families start with: gateway ID
    /// (ushort), device ID (uint), device type, lifetime in minutes and priority (one byte each),
    /// message time (uint seconds since 1970) and the gateway's 6-byte unique ID.
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class GatewayDHSP : DHSP
    {
        public const int GatewayHeaderSize = 19;

        public ushort GatewayID { get; set; }

        public uint DeviceID { get; set; }

        public eDeviceTypes DeviceType { get; set; }

        public byte Priority { get; set; }

        public byte[] GatewayUniqueID { get; set; } = new byte[6];

        /// <summary>
        /// Minutes the message stays valid: the TTL or expiry of the families.
        /// </summary>
        protected byte Lifetime { get; set; }

        protected override void WriteHeader(BinaryWriter w)
        {
            w.Write(GatewayID);
            w.Write(DeviceID);
            w.Write((byte)DeviceType);
            w.Write(Lifetime);
            w.Write(Priority);
            w.Write(ConvertDateTimeToZCL(MessageTime));
            WriteFixed(w, GatewayUniqueID, 6);
        }

        protected override void ReadHeader(BinaryReader r)
        {
            GatewayID = r.ReadUInt16();
            DeviceID = r.ReadUInt32();
            DeviceType = (eDeviceTypes)r.ReadByte();
            Lifetime = r.ReadByte();
            Priority = r.ReadByte();
            MessageTime = ConvertToDateTime(r.ReadUInt32());
            GatewayUniqueID = ReadFixed(r, 6);
        }
    }

    /// <summary>
    /// The gateway header followed by the extended header of the XDHSP and uDHSP families:
    /// transaction status, client transaction ID and status (one byte, uint, one byte), detail
    /// event ID (ushort) and the operator name (32 bytes, ASCII).
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class ExtendedGatewayDHSP : GatewayDHSP
    {
        public const int OperatorNameSize = 32;
        public const int ExtendedHeaderSize = 8 + OperatorNameSize;

        public eTransactionStatus TransactionStatus { get; set; }

        public uint ClientTransactionID { get; set; }

        public eTransactionStatus ClientTransactionStatus { get; set; }

        public ushort DetailEventID { get; set; }

        public string OperatorName { get; set; } = string.Empty;

        protected override void WriteHeader(BinaryWriter w)
        {
            base.WriteHeader(w);
            w.Write((byte)TransactionStatus);
            w.Write(ClientTransactionID);
            w.Write((byte)ClientTransactionStatus);
            w.Write(DetailEventID);
            WriteFixed(w, Encoding.ASCII.GetBytes(OperatorName ?? string.Empty), OperatorNameSize);
        }

        protected override void ReadHeader(BinaryReader r)
        {
            base.ReadHeader(r);
            TransactionStatus = (eTransactionStatus)r.ReadByte();
            ClientTransactionID = r.ReadUInt32();
            ClientTransactionStatus = (eTransactionStatus)r.ReadByte();
            DetailEventID = r.ReadUInt16();
            OperatorName = Encoding.ASCII.GetString(ReadFixed(r, OperatorNameSize)).TrimEnd('\0');
        }
    }
}
