// Stand-in (stubs/Symelor.Stubs.EncoderHub): console that runs the stand-in hub and sends its orders.
using System;
using System.Globalization;
using System.Linq;
using System.Threading;
using Newtonsoft.Json.Linq;
using Symelor.Framework.DeviceMessage.Lib;
using Symelor.Framework.Toolbox;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Mifare.Common;
using Symelor.Serialization.Helper;

namespace Symelor.Stubs.EncoderHub
{
    /// <summary>
    /// The stand-in hub as a console program: mono EncoderHub.exe [--port 18095]. It reads one
    /// order a line from standard input (see Help) and prints what the clients send back.
    /// </summary>
    public static class Program
    {
        private const string NotifyTo = "standin-hub";
        private static int _process;

        public static int Main(string[] args)
        {
            var port = 18095;
            for (var i = 0; i < args.Length - 1; i++)
            {
                if (args[i] == "--port")
                {
                    port = int.Parse(args[i + 1], CultureInfo.InvariantCulture);
                }
            }

            using (var hub = new EncoderHubServer(port, Console.Out))
            {
                hub.Start();
                Console.WriteLine("[hub] type 'help' for the orders");
                string line;
                while ((line = Console.ReadLine()) != null)
                {
                    line = line.Trim();
                    if (line.Length == 0 || line.StartsWith("#", StringComparison.Ordinal))
                    {
                        continue;
                    }

                    if (line.Equals("quit", StringComparison.OrdinalIgnoreCase) || line.Equals("exit", StringComparison.OrdinalIgnoreCase))
                    {
                        return 0;
                    }

                    try
                    {
                        Run(hub, line);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine("[hub] order not understood: " + ex.Message);
                    }
                }

                // Input closed (started in the background): serve until the process is stopped.
                Thread.Sleep(Timeout.Infinite);
                return 0;
            }
        }

        public static void Run(EncoderHubServer hub, string line)
        {
            var words = line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
            var order = words[0];
            Func<int, string> mac = i => words.Length > i && words[i] != "-" ? words[i] : RegisteredMac(hub);
            Func<int, uint> txn = i => words.Length > i ? uint.Parse(words[i], CultureInfo.InvariantCulture) : 1u;
            var process = "p-" + Interlocked.Increment(ref _process);

            switch (order.ToLowerInvariant())
            {
                case "help":
                    Help();
                    return;
                case "clients":
                    foreach (var client in hub.Clients)
                    {
                        Console.WriteLine("[hub] client {0} over {1}, started {2}, MacAddress header {3}", client.ConnectionId, client.Transport, client.Started,
                            client.Headers.TryGetValue("MacAddress", out var header) ? header : "-");
                    }

                    return;
                case "wait":
                    Thread.Sleep(TimeSpan.FromSeconds(double.Parse(words[1], CultureInfo.InvariantCulture)));
                    return;
                case "encodekey":
                    hub.EncodeKey(EncodeKeyRequest(mac(1), words.Length > 2 ? words[2] : "1",
                        words.Length > 3 ? words[3] : "1K", words.Length > 4 && words[4] != "-" ? words[4] : null, words.Length > 5 ? words[5] : "04A1B2C3"), NotifyTo, process);
                    break;
                case "readmifareexpress":
                    hub.ReadMifareExpress(mac(1), txn(2), NotifyTo, process);
                    break;
                case "requestmifarecardinfo":
                    hub.RequestMifareCardInfo(mac(1), txn(2), NotifyTo, process);
                    break;
                case "sendrequestidentify":
                    hub.SendRequestIdentify(mac(1), NotifyTo, process);
                    break;
                case "configureencoder":
                    hub.ConfigureEncoder(ConfigureRequest(mac(1), words.Length > 2 ? words[2] : "1", words.Length > 3 ? words[3] : null), NotifyTo, process);
                    break;
                case "getencoderconnectionstate":
                    hub.GetEncoderConnectionState(mac(1), NotifyTo, process);
                    break;
                case "canceloperations":
                    hub.CancelOperations(mac(1), NotifyTo, process);
                    break;
                case "erasekey":
                    hub.EraseKey(mac(1), txn(2), new Hex(words.Length > 3 ? words[3] : "04A1B2C3").ToBytes(), NotifyTo, process);
                    break;
                case "detectcardremoval":
                    hub.DetectCardRemoval(mac(1), txn(2), NotifyTo, process);
                    break;
                case "reconnectencoder":
                    hub.ReconnectEncoder();
                    return;
                case "invoke":
                    hub.Push(words[1], JArray.Parse(string.Join(" ", words.Skip(2))).Cast<object>().ToArray());
                    return;
                default:
                    Console.WriteLine("[hub] unknown order '{0}'; type 'help'", order);
                    return;
            }

            Console.WriteLine("[hub] sent as process {0}; the answer comes back as OnClientResponse with that process", process);
        }

        /// <summary>An encode request as the lodging server sends it (JSON of the EncoderEncodeKeyRequest of Symelor.Lodging.Common.Encoding).</summary>
        public static string EncodeKeyRequest(string mac, string transactionId, string cardSize, string payloadHex, string uidHex)
        {
            var size = ParseCardSize(cardSize);
            var payload = payloadHex != null ? new Hex(payloadHex).ToBytes() : SampleKeyImage(size);
            return HelperJson.ToJson(new EncoderEncodeKeyRequest
            {
                TransactionID = transactionId,
                EncoderMacAddress = mac,
                ConnectionType = eEncoderConnectionType.Usb,
                EncoderConnectionType = eEncoderConnectionType.Usb,
                CardSize = size,
                KeyUID = new Hex(uidHex).ToBytes(),
                KeyPayload = payload
            });
        }

        /// <summary>
        /// A configuration request; without a payload the encoder configuration message is built
        /// with the helper of Symelor.Framework.DeviceMessage.Lib (loopback addresses).
        /// </summary>
        public static string ConfigureRequest(string mac, string transactionId, string payloadHex)
        {
            var payload = payloadHex != null
                ? new Hex(payloadHex).ToBytes()
                : SymelorEncoderMessagesHelper.Instance.BuildDeviceConfigurationMessage(new SymelorEncoderMessageData
                {
                    MACAddress = mac,
                    TransactionID = transactionId,
                    ServerName = "localhost",
                    ServerStaticIP = "127.0.0.1",
                    DefaultGatewayIP = "127.0.0.1",
                    SubnetMask = "255.0.0.0",
                    DeviceStaticIP = "127.0.0.1",
                    LocalDNSIP = "127.0.0.1"
                });
            return HelperJson.ToJson(new EncoderConfigureRequest
            {
                TransactionID = transactionId,
                EncoderMacAddress = mac,
                ConnectionType = eEncoderConnectionType.Usb,
                ConfigurationStationName = Environment.MachineName,
                ConfigureEncoderPayload = payload
            });
        }

        public static MifareCardSize ParseCardSize(string text)
        {
            switch ((text ?? "1K").ToUpperInvariant())
            {
                case "MINI": return MifareCardSize.Classic_Mini;
                case "4K": return MifareCardSize.Classic_4K;
                case "2KPLUS": return MifareCardSize.Classic_2KPlus;
                default: return MifareCardSize.Classic_1K;
            }
        }

        /// <summary>A recognisable key image for the card size: each block filled with its number.</summary>
        public static byte[] SampleKeyImage(MifareCardSize size)
        {
            var bytes = size == MifareCardSize.Classic_Mini ? 320 : size == MifareCardSize.Classic_4K ? 4096 : size == MifareCardSize.Classic_2KPlus ? 2048 : 1024;
            var image = new byte[bytes];
            for (var i = 0; i < image.Length; i++)
            {
                image[i] = (byte)(i / 16);
            }

            return image;
        }

        private static string RegisteredMac(EncoderHubServer hub)
        {
            var registered = hub.Calls.LastOrDefault(c => c.Method == "RegisterMacAddress");
            var group = registered != null ? (string)registered.Args[0] : hub.Clients.Select(c => c.Headers.TryGetValue("MacAddress", out var h) ? h : null).FirstOrDefault(h => h != null);
            if (group == null)
            {
                throw new InvalidOperationException("no encoder has registered yet; give the MAC address");
            }

            // The group name is the connection type followed by the MAC address ("Usb0A1B2C3D4E5F").
            return group.StartsWith(eEncoderConnectionType.Usb.ToString(), StringComparison.Ordinal) ? group.Substring(3) : group;
        }

        private static void Help()
        {
            Console.WriteLine(@"[hub] orders (MAC '-' or left out: the registered encoder's; numbers are transaction IDs):
  EncodeKey [mac] [txn] [1K|4K|Mini|2KPlus] [payloadHex|-] [uidHex]
  ReadMifareExpress [mac] [txn]
  RequestMifareCardInfo [mac] [txn]
  SendRequestIdentify [mac]
  ConfigureEncoder [mac] [txn] [payloadHex]
  GetEncoderConnectionState [mac]
  CancelOperations [mac]
  EraseKey [mac] [txn] [uidHex]
  DetectCardRemoval [mac] [txn]
  ReconnectEncoder
  invoke <Method> <JSON array of arguments>
  clients | wait <seconds> | quit");
        }
    }
}
