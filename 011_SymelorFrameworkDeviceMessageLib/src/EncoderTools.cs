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
        /// to every encoder in the ACS property code message.
        /// </summary>
        public static readonly byte[] Norravio_code_table =
        {
            0x4E, 0x4F, 0x52, 0x52, 0x41, 0x56, 0x49, 0x4F, // "NORRAVIO"
            0x2D, 0x53, 0x59, 0x4D, 0x45, 0x4C, 0x4F, 0x52  // "-SYMELOR"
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
