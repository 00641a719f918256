using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using Symelor.Stubs.EncoderHub;
using Xunit;

namespace Symelor.EncoderService.Tests
{
    /// <summary>
    /// Each job of the encoder client service, ordered from the stand-in hub and carried out
    /// by the service's own hub handlers against the stand-in encoder.
    /// </summary>
    public class EncoderJobTests : IClassFixture<ServiceHostFixture>
    {
        private const string Mac = ServiceHostFixture.Mac;
        private static readonly TimeSpan Wait = TimeSpan.FromSeconds(30);
        private static int _process;
        private readonly ServiceHostFixture _f;

        public EncoderJobTests(ServiceHostFixture fixture)
        {
            _f = fixture;
            _f.SetEncoder("card=present", "answer=yes", "uid=04A1B2C3", "type=1K", "removal=300");
        }

        private EncoderHubServer Hub => _f.Hub;

        private static string NextProcess() => "job-" + System.Threading.Interlocked.Increment(ref _process);

        /// <summary>The order's acknowledgement, then its result.</summary>
        private JObject Answer(Guid taskId, string process, string expectedType)
        {
            Assert.NotNull(Hub.WaitForAck(taskId, Wait));
            var call = Hub.WaitForResponse(process, Wait);
            Assert.True(call != null, "no OnClientResponse for " + process + "\n" + string.Join("\n", _f.Output));
            Assert.Equal(expectedType, (string)call.Response["MessageType"]);
            Assert.Equal("desk", (string)call.Response["NotifyTo"]);
            return call.Result;
        }

        [Fact]
        public void TheServiceConnectedWithItsHeadersAndRegisteredItsEncoder()
        {
            var client = Hub.Clients.First();
            Assert.Equal("Usb" + Mac, client.Headers["MacAddress"]);
            Assert.StartsWith("CalletoClient;", client.Headers["renrara-API-Version"]);
            // TokenManager fetched a token from the web API's token endpoint (the SignalR helpers' GetToken).
            Assert.StartsWith("Bearer standin-", client.Headers["Authorization"]);
            Assert.Contains(Hub.Calls, c => c.Method == "RegisterMacAddress" && (string)c.Args[0] == "Usb" + Mac);
        }

        [Fact]
        public void SendRequestIdentify()
        {
            var process = NextProcess();
            var result = Answer(Hub.SendRequestIdentify(Mac, "desk", process), process, "RequestIdentifyResult");
            Assert.True((bool)result["IsSuccessful"]);
            // The encoder answered with its identification: the service registers it again.
            Assert.NotNull(Hub.WaitForCall(c => c.Method == "RegisterMacAddress" && c.At > DateTime.Now.AddSeconds(-10), Wait));
        }

        [Fact]
        public void GetEncoderConnectionState()
        {
            var process = NextProcess();
            var result = Answer(Hub.GetEncoderConnectionState(Mac, "desk", process), process, "GetEncoderStateResult");
            Assert.True((bool)result["IsSuccessful"]);
            Assert.Equal(1, (int)result["EncoderConnectionState"]); // Online
            process = NextProcess();
            result = Answer(Hub.GetEncoderConnectionState("112233445566", "desk", process), process, "GetEncoderStateResult");
            Assert.Equal(2, (int)result["EncoderConnectionState"]); // Offline: not this service's encoder
        }

        [Fact]
        public void RequestMifareCardInfo()
        {
            var process = NextProcess();
            var result = Answer(Hub.RequestMifareCardInfo(Mac, 21, "desk", process), process, "MifareMediaInfo");
            Assert.True((bool)result["IsSuccessful"]);
            Assert.True((bool)result["CardDetected"]);
            Assert.Equal("21", (string)result["TransactionID"]);
            Assert.Equal(Mac, (string)result["EncoderMACAddress"]);
            Assert.Equal(new byte[] { 0x04, 0xA1, 0xB2, 0xC3 }, Bytes(result["CardUID"]));
            Assert.Equal(2, (int)result["CardSize"]); // Classic_1K
        }

        [Fact]
        public void RequestMifareCardInfoWithoutACardTimesOut()
        {
            _f.SetEncoder("card=absent");
            var process = NextProcess();
            var result = Answer(Hub.RequestMifareCardInfo(Mac, 22, "desk", process), process, "MifareMediaInfo");
            Assert.False((bool)result["IsSuccessful"]);
            Assert.Equal("Timeout", (string)result["ErrorMessage"]);
        }

        [Fact]
        public void EncodeKeyThenReadMifareExpressGivesTheKeyBack()
        {
            var process = NextProcess();
            var request = Program.EncodeKeyRequest(Mac, "31", "1K", null, "04A1B2C3");
            var encoded = Answer(Hub.EncodeKey(request, "desk", process), process, "EncodingKeycardResult");
            Assert.True((bool)encoded["IsSuccessful"]);
            Assert.True((bool)encoded["EncodingStatus"]);
            Assert.Equal("31", (string)encoded["TransactionID"]);

            process = NextProcess();
            var read = Answer(Hub.ReadMifareExpress(Mac, 32, "desk", process), process, "ReadMifareCardResult");
            Assert.True((bool)read["IsSuccessful"]);
            Assert.Equal(2, (int)read["ReadStatus"]); // CompletedSuccess
            var image = ((JArray)read["KeyImage"]["$values"]).Select(Bytes).ToList();
            Assert.Equal(64, image.Count);
            Assert.Equal(Enumerable.Repeat((byte)5, 16).ToArray(), image[5]);
            Assert.Equal(new byte[] { 0x04, 0xA1, 0xB2, 0xC3 }, Bytes(read["CardUID"]));
        }

        [Fact]
        public void EncodeKeyOnAnEncoderWithoutACardFails()
        {
            _f.SetEncoder("card=absent");
            var process = NextProcess();
            var result = Answer(Hub.EncodeKey(Program.EncodeKeyRequest(Mac, "33", "1K", null, "04A1B2C3"), "desk", process), process, "EncodingKeycardResult");
            Assert.False((bool)result["EncodingStatus"]);
            Assert.Equal("FailedToEncodeKey", (string)result["ErrorMessage"]);
            Assert.Equal(0x21, (int)result["ErrorCode"]);
        }

        [Fact]
        public void EraseKey()
        {
            var process = NextProcess();
            var result = Answer(Hub.EraseKey(Mac, 41, new byte[] { 0x04, 0xA1, 0xB2, 0xC3 }, "desk", process), process, "EncoderEraseKeyResult");
            Assert.True((bool)result["IsSuccessful"]);
            Assert.Equal("41", (string)result["TransactionId"]);
        }

        [Fact]
        public void EraseKeyOfAnotherCardIsRefused()
        {
            var process = NextProcess();
            var result = Answer(Hub.EraseKey(Mac, 42, new byte[] { 1, 2, 3, 4 }, "desk", process), process, "EncoderEraseKeyResult");
            Assert.False((bool)result["IsSuccessful"]);
            Assert.Contains("Key ID mismatch", (string)result["ErrorMessage"]);
        }

        [Fact]
        public void DetectCardRemoval()
        {
            var process = NextProcess();
            var result = Answer(Hub.DetectCardRemoval(Mac, 51, "desk", process), process, "EncoderDetectCardRemovalResult");
            Assert.True((bool)result["IsSuccessful"]);
        }

        [Fact]
        public void ConfigureEncoder()
        {
            var process = NextProcess();
            var result = Answer(Hub.ConfigureEncoder(Program.ConfigureRequest(Mac, "61", null), "desk", process), process, "RequestIdentifyResult");
            Assert.True((bool)result["IsSuccessful"]);
            Assert.Equal(Mac, (string)result["EncoderMacAddress"]);
        }

        [Fact]
        public void ConfigureEncoderForAnotherEncoderIsRefused()
        {
            var process = NextProcess();
            var result = Answer(Hub.ConfigureEncoder(Program.ConfigureRequest("001122334455", "62", null), "desk", process), process, "RequestIdentifyResult");
            Assert.False((bool)result["IsSuccessful"]);
            Assert.Equal("NotValidEncoderMacAddressFault", (string)result["ErrorMessage"]);
        }

        [Fact]
        public void CancelOperationsEndsAPendingCardWait()
        {
            _f.SetEncoder("card=absent");
            var waiting = NextProcess();
            var detect = Hub.RequestMifareCardInfo(Mac, 71, "desk", waiting);
            Assert.NotNull(Hub.WaitForAck(detect, Wait));
            System.Threading.Thread.Sleep(1000);

            var process = NextProcess();
            var cancelled = Answer(Hub.CancelOperations(Mac, "desk", process), process, "AbortOperationInEncoderResult");
            Assert.True((bool)cancelled["IsSuccessful"]);

            var pending = Hub.WaitForResponse(waiting, TimeSpan.FromSeconds(5));
            Assert.NotNull(pending);
            Assert.True((bool)pending.Result["OperationWasCancelled"]);
            Assert.False((bool)pending.Result["CardDetected"]);
        }

        [Fact]
        public void ReconnectEncoderRegistersTheEncoderAgain()
        {
            var before = Hub.Calls.Count(c => c.Method == "RegisterMacAddress");
            Hub.ReconnectEncoder();
            Assert.NotNull(Hub.WaitForCall(c => c.Method == "RegisterMacAddress" && Hub.Calls.Count(x => x.Method == "RegisterMacAddress") > before, Wait));
        }

        [Fact]
        public void AnEncodeTheEncoderNeverAnswersTimesOut()
        {
            // The encoder takes the message on the USB link and then stays silent: the service
            // gives up after its 60-second operation timeout.
            _f.SetEncoder("card=present", "answer=no");
            var process = NextProcess();
            var started = DateTime.UtcNow;
            var taskId = Hub.EncodeKey(Program.EncodeKeyRequest(Mac, "81", "1K", null, "04A1B2C3"), "desk", process);
            Assert.NotNull(Hub.WaitForAck(taskId, Wait));
            var call = Hub.WaitForResponse(process, TimeSpan.FromSeconds(90));
            Assert.NotNull(call);
            var result = call.Result;
            Assert.False((bool)result["IsSuccessful"]);
            Assert.Equal("FailedToEncodeKey", (string)result["ErrorMessage"]);
            Assert.StartsWith("Symelor.Lodging.Common.Encoding.EncoderOperationException", (string)result["ErrorType"]);
            Assert.True(DateTime.UtcNow - started >= TimeSpan.FromSeconds(60));
        }

        private static byte[] Bytes(JToken token)
        {
            var value = token.Type == JTokenType.Object ? token["$value"] : token;
            return Convert.FromBase64String((string)value);
        }
    }
}
