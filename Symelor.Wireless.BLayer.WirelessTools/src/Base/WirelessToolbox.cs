// Types of the wireless toolbox that the library's messages use.
using System;
using System.Runtime.Serialization;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// How an RFID key was encoded; it has no members.
    /// </summary>
    public enum eRFIDEncodingTypes
    {
    }

    /// <summary>
    /// Lock identification of the multi-segment protocol. It carries the legacy lock's attributes
    /// under the same JSON names, which is what
    /// uDHSP_LegacyNorravioLockIdentification.JsonDeserialization reads back.
    /// </summary>
    [Serializable]
    [DataContract(Name = "uDHSP_LockIdentification")]
    public class uDHSP_LockIdentification : uDHSP_LegacyNorravioLockIdentification
    {
        public uDHSP_LockIdentification(eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech)
            : base(eMessageID, eWTech)
        {
        }
    }

    /// <summary>
    /// One key error code and its text.
    /// </summary>
    public struct KeyCode
    {
        public int KeyNo;
        public string Message;
    }

    public static class MessagesConstants
    {
        /// <summary>
        /// The lock's key error codes with their texts, from the eKeyErrors enums.
        /// </summary>
        public static readonly KeyCode[] KeyCodes = BuildKeyCodes(typeof(eKeyErrorsExpired), typeof(eKeyErrorsCanceled),
            typeof(eKeyErrorsNoAccess), typeof(eKeyErrorsOthers), typeof(eKeyErrorsWrongRoom));

        /// <summary>
        /// Table of the reflected CRC-32 (polynomial 0xEDB88320) that CRCFirmware32 folds each byte
        /// through.
        /// </summary>
        public static readonly uint[] crc32_table = BuildCrc32Table();

        private static KeyCode[] BuildKeyCodes(params Type[] enums)
        {
            var codes = new System.Collections.Generic.List<KeyCode>();
            foreach (Type t in enums)
            {
                foreach (Enum e in Enum.GetValues(t))
                {
                    if (Convert.ToInt32(e) != 0)
                        codes.Add(new KeyCode { KeyNo = Convert.ToInt32(e), Message = Symelor.Framework.Toolbox.StringEnum.GetStringValue(e) });
                }
            }
            return codes.ToArray();
        }

        private static uint[] BuildCrc32Table()
        {
            uint[] table = new uint[256];
            for (uint n = 0; n < 256; n++)
            {
                uint c = n;
                for (int k = 0; k < 8; k++)
                    c = (c & 1) != 0 ? 0xEDB88320 ^ (c >> 1) : c >> 1;
                table[n] = c;
            }
            return table;
        }
    }

    /// <summary>
    /// The 17-byte key card image: GetCard reads the card from its characters (one a byte),
    /// SetCard gives the bytes to write back. Neither applies a card cipher, so the image is
    /// kept as it is read.
    /// </summary>
    public class NorravioCryptoServices
    {
        public byte[] GetCard(string card)
        {
            byte[] bytes = new byte[card.Length];
            for (int i = 0; i < card.Length; i++)
                bytes[i] = (byte)card[i];
            return bytes;
        }

        public byte[] SetCard(byte[] card)
        {
            return (byte[])card.Clone();
        }
    }
}
