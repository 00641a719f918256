using System.Threading;

namespace Symelor.Framework.DeviceMessage.Lib
{
    /// <summary>
    /// Helpers the encoder message builders share: the DHSP message sequence numbers, the property
    /// code table sent to the encoders, and the byte swap of IPv4 addresses.
    /// </summary>
    public static class EncoderTools
    {
        private static int _sequence;

        /// <summary>
        /// The property code table: one byte a character of the property code string that is sent
        /// to every encoder in the ACS property code message. No caller fixes its value; the message
        /// sends it as ASCII, so it holds the neutral ASCII characters "0123456789ABCDEF".
        /// </summary>
        public static readonly byte[] Norravio_code_table =
        {
            0x30, 0x31, 0x32, 0x33, 0x34, 0x35, 0x36, 0x37, // "01234567"
            0x38, 0x39, 0x41, 0x42, 0x43, 0x44, 0x45, 0x46  // "89ABCDEF"
        };

        /// <summary>
        /// The next message sequence number, unique within the process so that each answer can be
        /// matched to its message. Starts at 1, never gives 0, and wraps after uint.MaxValue.
        /// </summary>
        public static uint GetDHSPMessageSequenceNO()
        {
            while (true)
            {
                var next = unchecked((uint)Interlocked.Increment(ref _sequence));
                if (next != 0)
                {
                    return next;
                }
            }
        }

        /// <summary>
        /// Swaps the byte order of a 32-bit value, e.g. 0x0100007F becomes 0x7F000001. Used both
        /// to write IPv4 addresses into messages and to read them back.
        /// </summary>
        public static uint ReverseBytes(uint value)
        {
            return (value & 0x000000FFU) << 24 | (value & 0x0000FF00U) << 8 |
                   (value & 0x00FF0000U) >> 8 | (value & 0xFF000000U) >> 24;
        }
    }
}
