/*
 * Turns a zero-padded firmware version byte array into text.
 */
using System.Text;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public static class eDSHP_Utilities
    {
        public static string FWVersionByteToString(object oData)
        {
            byte[] arr1 = (byte[])oData;
            // Trailing zero bytes are trimmed before UTF-8 decoding: {0x31,0x2E,0x32,0,0} gives
            // length 3 and "1.2", and an all-zero array gives an empty string.
            int len = arr1.Length - 1;
            while (len >= 0 && arr1[len] == 0)
            {
                len--;
            }

            len++;
            byte[] ByteArr = new byte[len];
            for (int i = 0; i < ByteArr.Length; i++)
            {
                ByteArr[i] = (arr1[i]);
            }

            return System.Text.Encoding.UTF8.GetString(ByteArr);
        }
    }
}
