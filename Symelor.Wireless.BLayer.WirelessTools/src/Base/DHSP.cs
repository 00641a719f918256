using System;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.InteropServices;
using System.Text;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Attribute IDs of the transport that every message family shares.
    /// </summary>
    public enum eTransportAttributes
    {
        hdi_TransactionID = 0xF000
    }

    /// <summary>
    /// Attribute IDs that eDHSP messages may carry apart from their own.
    /// </summary>
    public enum eMessage_eDHSP
    {
        OSGIP_DHSP_TRANSID = 0xF000,
        OSGIP_DHSP_OBJPTR = 0xF003
    }

    /// <summary>
    /// What every DHSP message family shares: the frame around the attributes, the attribute codec,
    /// the optional encryption and the time conversions.
    ///
    /// Frame (little-endian): sync A1 B2 C3 D4, the total frame length (uint), the message class
    /// (ushort), the family header, then attribute records, then the CRC-32 (uint) of every byte
    /// before it. A record is its ID (ushort), its ZCL type (byte) and its data: fixed-size types
    /// as that many bytes, short strings after a one-byte length, blobs after a four-byte length,
    /// other types after a two-byte length. The transaction ID is the first record (0xF000); the
    /// items of a message follow one another, parted by an empty 0xF0FF record, and a last empty
    /// 0xF0FF record ends the records. With encryption, every byte after the length is XORed with
    /// a key stream taken from the CRC-32 table, so the sync and the length stay readable.
    /// </summary>
    [Serializable]
    [DataContract]
    public abstract class DHSP
    {
        public static readonly byte[] SyncBytes = { 0xA1, 0xB2, 0xC3, 0xD4 };
        public const int FramePrefixSize = 8;

        /// <summary>
        /// Shown as a nested type so that family.CRCFirmware32.computeCRC32 reads the firmware CRC.
        /// </summary>
        public class CRCFirmware32 : WirelessTools.CRCFirmware32
        {
        }

        public static readonly HexEncoding HexEncoder = new HexEncoding();

        /// <summary>
        /// The log of all messages; the last log handed to a CreateMessageClass.
        /// </summary>
        protected static LogMessages m_EventLog = new LogMessages("Wireless");

        private uint m_TransactionID;
        private DateTime m_MessageTime = DateTime.Now;

        public uint TransactionID
        {
            get { return m_TransactionID; }
            set { m_TransactionID = value; }
        }

        public DateTime MessageTime
        {
            get { return m_MessageTime; }
            set { m_MessageTime = value; }
        }

        protected virtual void Init()
        {
        }

        /// <summary>
        /// The attribute IDs of the message, as the values of its attribute enum; null for none.
        /// </summary>
        protected abstract Array ClassAttributeEnumType();

        /// <summary>
        /// How many items the message carries; each attribute is asked for once an item.
        /// </summary>
        protected abstract int GetMessageItemCT();

        protected abstract bool MapFromAttributs(ushort ID, object oData, ushort iIndex);

        protected abstract bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex);

        /// <summary>
        /// The message class as it goes on the wire.
        /// </summary>
        protected abstract ushort MessageClassID { get; }

        protected abstract void WriteHeader(BinaryWriter w);

        protected abstract void ReadHeader(BinaryReader r);

        #region Time

        private static readonly DateTime Epoch = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);

        /// <summary>
        /// Seconds since 1970-01-01 to a date.
        /// </summary>
        public static DateTime ConvertToDateTime(uint uiSeconds)
        {
            return Epoch.AddSeconds(uiSeconds);
        }

        /// <summary>
        /// A date to whole seconds since 1970-01-01; the Kind of the date is not looked at.
        /// </summary>
        public static uint ConvertDateTimeToZCL(DateTime dtValue)
        {
            return (uint)((dtValue.Ticks - Epoch.Ticks) / TimeSpan.TicksPerSecond);
        }

        #endregion

        #region Marshaling

        /// <summary>
        /// The marshaled bytes of a value, structLen long.
        /// </summary>
        protected static byte[] Serialize(object AStruct, int structLen)
        {
            IntPtr buff = Marshal.AllocHGlobal(structLen);
            try
            {
                Marshal.StructureToPtr(AStruct, buff, false);
                byte[] data = new byte[structLen];
                Marshal.Copy(buff, data, 0, structLen);
                return data;
            }
            finally
            {
                Marshal.FreeHGlobal(buff);
            }
        }

        /// <summary>
        /// Reads a value of structType from the first structLen bytes of data; shorter data is
        /// read as if zero-filled to structLen.
        /// </summary>
        protected static void DeSerialize(ref byte[] data, int structLen, Type structType, ref object DestObj)
        {
            byte[] local = new byte[structLen];
            Array.Copy(data, local, Math.Min(structLen, data.Length));
            IntPtr buff = Marshal.AllocHGlobal(structLen);
            try
            {
                Marshal.Copy(local, 0, buff, structLen);
                DestObj = Marshal.PtrToStructure(buff, structType);
            }
            finally
            {
                Marshal.FreeHGlobal(buff);
            }
        }

        #endregion

        #region Attribute codec

        private static byte[] ValueToBytes(object oData, eAttributeTypes AType)
        {
            int len = ZigbeeAttribute.GetAttributeLength(AType);
            if (oData == null || AType == eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE)
                return new byte[0];

            byte[] raw;
            if (oData is byte[])
                raw = (byte[])oData;
            else if (oData is string)
                raw = Encoding.UTF8.GetBytes((string)oData);
            else if (oData is bool)
                raw = new[] { (byte)((bool)oData ? 1 : 0) };
            else if (oData is DateTime)
                raw = BitConverter.GetBytes(ConvertDateTimeToZCL((DateTime)oData));
            else if (oData is Enum || oData is IConvertible)
            {
                object v0 = oData is Enum ? Convert.ChangeType(oData, Enum.GetUnderlyingType(oData.GetType())) : oData;
                IConvertible c = (IConvertible)v0;
                ulong v = IsSigned(c) ? (ulong)c.ToInt64(null) : c.ToUInt64(null);
                int size = len > 0 ? len : Marshal.SizeOf(v0.GetType());
                raw = new byte[size];
                for (int i = 0; i < size; i++)
                    raw[i] = (byte)(v >> (8 * i));
            }
            else
                raw = Serialize(oData, Marshal.SizeOf(oData));

            if (len > 0 && raw.Length != len)
            {
                byte[] fixedRaw = new byte[len];
                Array.Copy(raw, fixedRaw, Math.Min(len, raw.Length));
                raw = fixedRaw;
            }
            return raw;
        }

        private static bool IsSigned(IConvertible c)
        {
            switch (c.GetTypeCode())
            {
                case TypeCode.SByte:
                case TypeCode.Int16:
                case TypeCode.Int32:
                case TypeCode.Int64:
                    return true;
            }
            return false;
        }

        private static void WriteAttribute(BinaryWriter w, ushort ID, eAttributeTypes AType, byte[] data)
        {
            w.Write(ID);
            w.Write((byte)AType);
            int len = ZigbeeAttribute.GetAttributeLength(AType);
            if (len == -1)
            {
                if (data.Length > byte.MaxValue)
                    throw new InvalidDataException("Attribute 0x" + ID.ToString("X4") + " is longer than a short string allows.");
                w.Write((byte)data.Length);
            }
            else if (len == -2)
                w.Write((uint)data.Length);
            else if (len < 0)
            {
                if (data.Length > ushort.MaxValue)
                    throw new InvalidDataException("Attribute 0x" + ID.ToString("X4") + " is too long.");
                w.Write((ushort)data.Length);
            }
            w.Write(data);
        }

        private static byte[] ReadAttributeData(BinaryReader r, eAttributeTypes AType)
        {
            long len = ZigbeeAttribute.GetAttributeLength(AType);
            if (len == -1)
                len = r.ReadByte();
            else if (len == -2)
                len = r.ReadUInt32();
            else if (len < 0)
                len = r.ReadUInt16();
            if (len > r.BaseStream.Length - r.BaseStream.Position)
                throw new EndOfStreamException();
            return r.ReadBytes((int)len);
        }

        #endregion

        #region Fixed fields

        /// <summary>
        /// value in exactly size bytes, cut or zero-filled.
        /// </summary>
        protected static void WriteFixed(BinaryWriter w, byte[] value, int size)
        {
            byte[] b = new byte[size];
            if (value != null)
                Array.Copy(value, b, Math.Min(size, value.Length));
            w.Write(b);
        }

        protected static byte[] ReadFixed(BinaryReader r, int size)
        {
            byte[] b = r.ReadBytes(size);
            if (b.Length != size)
                throw new EndOfStreamException();
            return b;
        }

        #endregion

        #region Frame

        /// <summary>
        /// The message as a frame: header, transaction ID, every attribute the message maps for
        /// each of its items, end of stream and CRC. AttributeCount is the number of the message's
        /// own attributes written.
        /// </summary>
        protected byte[] BuildFrame(ref ushort AttributeCount, bool bEncrypt)
        {
            AttributeCount = 0;
            MemoryStream ms = new MemoryStream();
            BinaryWriter w = new BinaryWriter(ms);
            w.Write(SyncBytes);
            w.Write(0u);
            w.Write(MessageClassID);
            WriteHeader(w);
            WriteAttribute(w, (ushort)eGlobalAttributes.ESGIP_TRANS_ID, eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE, BitConverter.GetBytes(TransactionID));

            Array ids = ClassAttributeEnumType();
            int items = GetMessageItemCT();
            for (int item = 0; ids != null && item < items; item++)
            {
                if (item > 0)
                    WriteAttribute(w, (ushort)eGlobalAttributes.ESGIP_MSG_EOS, eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE, new byte[0]);
                foreach (object id in ids)
                {
                    ushort ID = Convert.ToUInt16(id);
                    object oData = null;
                    eAttributeTypes AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                    if (MapToAttributs(ID, ref oData, ref AType, (ushort)item))
                    {
                        WriteAttribute(w, ID, AType, ValueToBytes(oData, AType));
                        AttributeCount++;
                    }
                }
            }

            WriteAttribute(w, (ushort)eGlobalAttributes.ESGIP_MSG_EOS, eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE, new byte[0]);
            w.Flush();
            ms.Position = SyncBytes.Length;
            w.Write((uint)(ms.Length + 4));
            w.Flush();
            ms.Position = ms.Length;
            byte[] crcPart = ms.ToArray();
            w.Write(WirelessTools.CRCFirmware32.computeCRC32(0, ref crcPart));
            w.Flush();

            byte[] frame = ms.ToArray();
            if (bEncrypt)
                Transform(frame);
            return frame;
        }

        /// <summary>
        /// Checks the sync and the length of a frame, decrypts it in place when asked, and gives
        /// the message class. False for a frame that is too short, out of sync or of another length
        /// than it says.
        /// </summary>
        protected static bool OpenFrame(byte[] frame, bool bUseEncryption, LogMessages log, out ushort messageClassID)
        {
            messageClassID = 0;
            if (frame == null || frame.Length < FramePrefixSize + 2)
            {
                log?.LogError("DHSP frame too short.");
                return false;
            }
            for (int i = 0; i < SyncBytes.Length; i++)
            {
                if (frame[i] != SyncBytes[i])
                {
                    log?.LogError("DHSP frame without sync.");
                    return false;
                }
            }
            if (BitConverter.ToUInt32(frame, SyncBytes.Length) != frame.Length)
            {
                log?.LogError("DHSP frame length " + BitConverter.ToUInt32(frame, SyncBytes.Length) + " but " + frame.Length + " bytes received.");
                return false;
            }
            if (bUseEncryption)
                Transform(frame);
            messageClassID = BitConverter.ToUInt16(frame, FramePrefixSize);
            return true;
        }

        /// <summary>
        /// Checks the CRC of an opened frame and reads its header and attribute records into this
        /// message, the items numbered from 1; the closing 0xF0FF record is handed on with the
        /// number after the last item's, or with 1 when the message holds no item. False when the
        /// CRC is wrong or the records end early.
        /// </summary>
        protected bool ReadFrame(byte[] frame, ref ushort AttributeCount)
        {
            AttributeCount = 0;
            try
            {
                int end = frame.Length - 4;
                byte[] crcPart = new byte[Math.Max(end, 0)];
                Array.Copy(frame, crcPart, crcPart.Length);
                if (end < FramePrefixSize + 2 || WirelessTools.CRCFirmware32.computeCRC32(0, ref crcPart) != BitConverter.ToUInt32(frame, end))
                {
                    m_EventLog?.LogError("DHSP frame CRC is wrong.");
                    return false;
                }

                BinaryReader r = new BinaryReader(new MemoryStream(crcPart));
                r.BaseStream.Position = FramePrefixSize + 2;
                ReadHeader(r);
                ushort item = 1;
                bool itemRead = false;
                while (true)
                {
                    ushort ID = r.ReadUInt16();
                    eAttributeTypes AType = (eAttributeTypes)r.ReadByte();
                    byte[] data = ReadAttributeData(r, AType);

                    if (ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS)
                    {
                        if (r.BaseStream.Position < end)
                        {
                            item++;
                            continue;
                        }
                        MapFromAttributs(ID, null, itemRead ? (ushort)(item + 1) : item);
                        return true;
                    }
                    if (data.Length == 0 && AType != eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE)
                        continue;
                    if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID && data.Length >= 4)
                        TransactionID = BitConverter.ToUInt32(data, 0);
                    else
                    {
                        AttributeCount++;
                        itemRead = true;
                    }
                    if (!MapFromAttributs(ID, AType == eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE ? null : data, item))
                        m_EventLog?.LogWarning(GetType().Name + ": attribute 0x" + ID.ToString("X4") + " not taken.");
                }
            }
            catch (EndOfStreamException)
            {
                m_EventLog?.LogError("DHSP frame ends early.");
            }
            catch (Exception e)
            {
                m_EventLog?.LogError(GetType().Name + ": frame not read.", e);
            }
            return false;
        }

        /// <summary>
        /// XORs every byte after the sync and the length with a key stream from the CRC-32 table;
        /// the same call encrypts and decrypts.
        /// </summary>
        private static void Transform(byte[] frame)
        {
            for (int i = FramePrefixSize; i < frame.Length; i++)
                frame[i] ^= (byte)(MessagesConstants.crc32_table[(i - FramePrefixSize + 1) & 0xFF] >> 8);
        }

        #endregion

        /// <summary>
        /// A new message of the class that the map names; null, logged, for a class without one.
        /// The log, when given, becomes the messages' log.
        /// </summary>
        protected static T NewMessage<T, E>(System.Collections.Generic.Dictionary<E, Type> map, E eMsg, LogMessages log, params object[] args) where T : DHSP
        {
            Type t;
            if (!map.TryGetValue(eMsg, out t))
            {
                (log ?? m_EventLog)?.LogError("No " + typeof(E).Name + " message class " + eMsg + ".");
                return null;
            }
            if (log != null)
                m_EventLog = log;
            object[] ctorArgs = new object[args.Length + 1];
            ctorArgs[0] = eMsg;
            args.CopyTo(ctorArgs, 1);
            return (T)Activator.CreateInstance(t, ctorArgs);
        }

        /// <summary>
        /// Opens a frame, makes the message its class names through create, and reads the frame
        /// into it; null when any step fails.
        /// </summary>
        protected static T ReadMessage<T>(byte[] RecvBuf, bool bUseEncryption, LogMessages log, ref ushort AttributeCount, Func<ushort, T> create) where T : DHSP
        {
            ushort classID;
            if (!OpenFrame(RecvBuf, bUseEncryption, log, out classID))
                return null;
            T msg = create(classID);
            if (msg == null || !msg.ReadFrame(RecvBuf, ref AttributeCount))
                return null;
            return msg;
        }
    }
}
