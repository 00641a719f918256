/*
 * Extension methods that put a bracketed tag for a transaction ID, MAC address, IP address or
 * client machine name in front of a log string, and return the string unchanged when the value is
 * null or empty. Chained calls stack the tags in reverse order:
 * "x".AddMacAddress("m").AddTransactionId("t") gives "[TransactionId: t][MacAddress: m]x".
 */
namespace Symelor.Framework.DeviceMessage.Lib.log
{
    public static class LogExtention
    {
        public static string AddTransactionId(this string str, string tid)
        {
            if (string.IsNullOrEmpty(tid) == false)
            {
                // No separator follows the tag, and a null str concatenates as empty, leaving just
                // the tag.
                return "[TransactionId: " + tid + "]" + str;
            }
            else
            {
                return str;
            }
        }

        public static string AddMacAddress(this string str, string mac)
        {
            if (string.IsNullOrEmpty(mac) == false)
            {
                return "[MacAddress: " + mac + "]" + str;
            }
            else
            {
                return str;
            }
        }

        public static string AddIpAddress(this string str, string ip)
        {
            if (string.IsNullOrEmpty(ip) == false)
            {
                return "[IpAddress: " + ip + "]" + str;
            }
            else
            {
                return str;
            }
        }

        public static string AddClientMachineName(this string str, string machinename)
        {
            if (string.IsNullOrEmpty(machinename) == false)
            {
                return "[ClientMachineName: " + machinename + "]" + str;
            }
            else
            {
                return str;
            }
        }
    }
}
