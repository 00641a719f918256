// The toolbox types that the wireless library, the device message library and the lodging
// device client service use under Symelor.Framework.Toolbox: the enum text attribute, the event
// log, and the hex helpers.
using System;
using System.Diagnostics;
using System.Reflection;
using System.Text;

namespace Symelor.Framework.Toolbox
{
    /// <summary>
    /// Display text of an enum member, read back by StringEnum.GetStringValue.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class StringValueAttribute : Attribute
    {
        public StringValueAttribute(string value)
        {
            Value = value;
        }

        public string Value { get; }
    }

    public static class StringEnum
    {
        /// <summary>
        /// The StringValue text of the member, or null when it has none.
        /// </summary>
        public static string GetStringValue(Enum value)
        {
            FieldInfo fi = value.GetType().GetField(value.ToString());
            if (fi == null)
                return null;
            StringValueAttribute[] attrs = (StringValueAttribute[])fi.GetCustomAttributes(typeof(StringValueAttribute), false);
            return attrs.Length > 0 ? attrs[0].Value : null;
        }
    }

    /// <summary>
    /// Event log of one source; entries go to the trace listeners.
    /// </summary>
    public class LogMessages
    {
        private readonly string m_Source;

        public LogMessages(string source)
        {
            m_Source = source;
        }

        public void LogMessage(string message)
        {
            Trace.TraceInformation("{0}: {1}", m_Source, message);
        }

        public void LogWarning(string message)
        {
            Trace.TraceWarning("{0}: {1}", m_Source, message);
        }

        public void LogError(string message)
        {
            Trace.TraceError("{0}: {1}", m_Source, message);
        }

        public void LogError(Exception ex)
        {
            LogError(Convert.ToString(ex));
        }

        public void LogError(string message, Exception ex)
        {
            LogError(message + " " + ex);
        }
    }

    /// <summary>
    /// Byte array and hex text conversions.
    /// </summary>
    public class HexEncoding
    {
        public static bool CompareByteArrays(byte[] a1, byte[] a2)
        {
            if (a1 == null || a2 == null)
                return a1 == a2;
            if (a1.Length != a2.Length)
                return false;
            for (int i = 0; i < a1.Length; i++)
            {
                if (a1[i] != a2[i])
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Bytes of the hex digits in hexString; discarded counts the other characters, which are
        /// skipped. An odd last digit is dropped.
        /// </summary>
        public static byte[] GetBytes(string hexString, out int discarded)
        {
            discarded = 0;
            StringBuilder digits = new StringBuilder();
            foreach (char c in hexString ?? string.Empty)
            {
                if (Uri.IsHexDigit(c))
                    digits.Append(c);
                else
                    discarded++;
            }
            if (digits.Length % 2 != 0)
            {
                discarded++;
                digits.Length--;
            }
            byte[] bytes = new byte[digits.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = Convert.ToByte(digits.ToString(i * 2, 2), 16);
            return bytes;
        }

        /// <summary>
        /// Upper-case hex digits, two a byte, no separator.
        /// </summary>
        public string ToString(byte[] bytes)
        {
            return bytes == null ? string.Empty : BitConverter.ToString(bytes).Replace("-", string.Empty);
        }

        /// <summary>
        /// Upper-case hex pairs separated by a space, e.g. "0A 1B".
        /// </summary>
        public void ConvertByteArrayToHexDisplayString(byte[] bytes, ref string display)
        {
            display = bytes == null ? string.Empty : BitConverter.ToString(bytes).Replace("-", " ");
        }
    }

    /// <summary>
    /// A byte value written as hex text: built from bytes, from hex text (separators such as ':'
    /// are skipped) or from a number of a given byte width (most significant byte first).
    /// </summary>
    public class Hex : HexEncoding
    {
        private readonly byte[] m_Bytes;

        public Hex()
        {
            m_Bytes = new byte[0];
        }

        public Hex(byte[] bytes)
        {
            m_Bytes = bytes == null ? new byte[0] : (byte[])bytes.Clone();
        }

        public Hex(string hexString)
        {
            int discarded;
            m_Bytes = GetBytes(hexString, out discarded);
        }

        public Hex(ulong value, int byteCount)
        {
            m_Bytes = new byte[byteCount];
            for (int i = byteCount - 1; i >= 0; i--)
            {
                m_Bytes[i] = (byte)value;
                value >>= 8;
            }
        }

        public byte[] ToBytes()
        {
            return (byte[])m_Bytes.Clone();
        }

        public override string ToString()
        {
            return ToString(m_Bytes);
        }
    }
}

namespace Symelor.Framework.Toolbox.Task
{
    /// <summary>
    /// Runs asynchronous work to its end from synchronous code.
    /// </summary>
    public static class AsyncHelper
    {
        public static void RunSync(Func<System.Threading.Tasks.Task> work)
        {
            System.Threading.Tasks.Task.Run(work).GetAwaiter().GetResult();
        }

        public static T RunSync<T>(Func<System.Threading.Tasks.Task<T>> work)
        {
            return System.Threading.Tasks.Task.Run(work).GetAwaiter().GetResult();
        }
    }
}
