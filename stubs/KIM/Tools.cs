// Stand-in for the lock vendor's general tools (KIM.GEN, KIM.GEN.Tools): return codes, languages,
// byte order, string splitting, the local address lookup and a message queue pumped by a worker
// thread. Written from the callers in EPlexIntegration.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;

namespace KIM.GEN
{
    public static class Common
    {
        /// <summary>Site id that asks the server not to filter by site.</summary>
        public const uint BypassSiteFiltering = uint.MaxValue;
        public const ulong INVALID_SESSION_TICKET = 0;
    }
}

namespace KIM.GEN.Tools
{
    public enum eSymelorLanguages { eLanguageEnglishCanadian, eLanguageFrenchCanadian, eLanguageSpanish }

    public class KIMTools
    {
        /// <summary>Answers of the lock server's session calls.</summary>
        public enum eMonRetCodes
        {
            eInitialize, eOK, eOK_ModifyResetMasterPwd, eChangeResetMasterPwd, eLoginPwdBlank,
            eInvalidAccount, eInvalidPwd, eSessionResetPwd, eLCDConfigurator
        }
    }

    public static class EndianConverter
    {
        /// <summary>The bytes in reverse order (a new array).</summary>
        public static byte[] ReverseBytes(byte[] bytes)
        {
            var copy = (byte[])bytes.Clone();
            Array.Reverse(copy);
            return copy;
        }
    }

    public static class StringUtils
    {
        /// <summary>The parts of text between separators, empty parts left out.</summary>
        public static List<string> GetSubstrings(string text, char separator) =>
            (text ?? "").Split(separator).Where(s => s.Length > 0).ToList();
    }

    public static class Ping2
    {
        /// <summary>This machine's IPv4 address on its first working network interface (loopback when it has none).</summary>
        public static bool GetIPEndPoint(ref IPEndPoint endPoint)
        {
            var address = NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .SelectMany(n => n.GetIPProperties().UnicastAddresses)
                .Select(a => a.Address)
                .FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
            endPoint = new IPEndPoint(address ?? IPAddress.Loopback, 0);
            return address != null;
        }
    }

    /// <summary>
    /// A FIFO queue of messages. With a consumer set, PumpMessages(True) starts a worker that hands
    /// each message to it; ResumeQueue(True) wakes the worker, ResumeQueue(False) holds it.
    /// </summary>
    public class CQueueManager : IDisposable
    {
        public delegate void ConsumerDelegate(object message);

        readonly Queue<object> queue = new Queue<object>();
        readonly ManualResetEvent resume = new ManualResetEvent(true);
        readonly AutoResetEvent arrived = new AutoResetEvent(false);
        Thread pump;
        volatile bool pumping;

        public string QueueName { get; set; }
        public ConsumerDelegate ConsumerCallback { get; set; }

        public void EnqueueMessage(object message)
        {
            lock (queue) queue.Enqueue(message);
            arrived.Set();
        }

        public int GetQueueCount() { lock (queue) return queue.Count; }

        /// <summary>The oldest message, or Nothing when the queue is empty.</summary>
        public object DequeueMsgSync() { lock (queue) return queue.Count > 0 ? queue.Dequeue() : null; }

        public void ResumeQueue(bool resumeQueue)
        {
            if (resumeQueue) resume.Set(); else resume.Reset();
            arrived.Set();
        }

        public void PumpMessages(bool start, int waitMilliseconds = 500)
        {
            if (!start)
            {
                pumping = false;
                arrived.Set(); resume.Set();
                if (pump != null && pump != Thread.CurrentThread) pump.Join(Math.Max(waitMilliseconds, 1000));
                pump = null;
                return;
            }
            if (pumping) return;
            pumping = true;
            pump = new Thread(() =>
            {
                while (pumping)
                {
                    arrived.WaitOne(waitMilliseconds);
                    resume.WaitOne(waitMilliseconds);
                    object message;
                    while (pumping && ConsumerCallback != null && (message = DequeueMsgSync()) != null)
                        ConsumerCallback(message);
                }
            }) { IsBackground = true, Name = QueueName };
            pump.Start();
        }

        public void Dispose()
        {
            PumpMessages(false);
            arrived.Dispose(); resume.Dispose();
        }
    }
}
