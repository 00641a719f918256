namespace Symelor.Wireless.BLayer.WirelessTools
{
// ---------------------------------------------- CRC32

    /// <summary>
    /// Computes a 32-bit CRC over a byte buffer, starting from the given CRC value.
    /// </summary>
    public class CRCFirmware32
    {
        /// <summary>
        /// The input and result are both inverted, so passing a previous result continues the
        /// checksum across several buffers.
        /// </summary>
        public static uint computeCRC32(uint crc, ref byte[] buf )
        {
            // CRC_XOROT
            crc = ~crc;

            for (int i = 0; i < buf.Length; i++)
            {
                // Each byte is folded in through a lookup table indexed by the low eight bits.
                crc = MessagesConstants.crc32_table[((int)(crc) ^ buf[i]) & 0xFF] ^ (crc >> 8); 
            }
            return ~crc;
        }
    }
}
