using System;
using Newtonsoft.Json;
using Symelor.Lodging.Common.Encoding;
using Symelor.Lodging.Mifare.Common;
using Symelor.Serialization.Helper;
using Xunit;

namespace Symelor.Devices.Tests
{
    /// <summary>Symelor.Lodging.Common.Encoding: the encoder state enums and the request contracts as the client service fills them.</summary>
    public class EncodingContractTests
    {
        [Fact]
        public void AStateMessageStartsUnknownIdleAndResetsOnlyItsStateMembers()
        {
            var message = new EncoderStateMessage
            {
                SymelorEncoderMessageType = eEncoderMessageType.EncoderConnectionState,
                ConnectionState = eEncoderConnectionState.Online,
                TransactionState = eEncoderTransactionState.CompletedFailedCancelled,
                EcoderMACAddress = "0A1B2C3D4E5F",
                EncoderConnectionType = eEncoderConnectionType.Usb,
                ClientMachineName = "desk-1"
            };

            message.Initialize();

            Assert.Equal(eEncoderMessageType.Unknown, message.SymelorEncoderMessageType);
            Assert.Equal(eEncoderConnectionState.Unknown, message.ConnectionState);
            Assert.Equal(eEncoderProcessingState.Idle, message.ProcessingState);
            Assert.Equal(eEncoderTransactionState.Unknown, message.TransactionState);
            Assert.Equal(string.Empty, message.EcoderMACAddress);
            // Connection type and machine name are kept.
            Assert.Equal(eEncoderConnectionType.Usb, message.EncoderConnectionType);
            Assert.Equal("desk-1", message.ClientMachineName);
        }

        [Fact]
        public void AnEncodeKeyRequestArrivesAsJsonAndIsReadBackWithToObject()
        {
            // The lodging server sends the request as a string; the client service reads it with
            // "...".ToObject<EncoderEncodeKeyRequest>().
            var sent = new EncoderEncodeKeyRequest
            {
                TransactionID = "4711",
                EncoderMacAddress = "0A1B2C3D4E5F",
                ConnectionType = eEncoderConnectionType.Usb,
                KeyUID = new byte[] { 1, 2, 3, 4 },
                KeyPayload = new byte[] { 9, 8, 7 },
                CardSize = MifareCardSize.Classic_1K
            };

            var json = HelperJson.ToJson(sent);
            var back = json.ToObject<EncoderEncodeKeyRequest>();
            Assert.Equal("4711", back.TransactionID);
            Assert.Equal(MifareCardSize.Classic_1K, back.CardSize);
            Assert.Equal(new byte[] { 1, 2, 3, 4 }, back.KeyUID);
            Assert.Equal(eEncoderConnectionType.Usb, back.ConnectionType);

            // A plain JSON body without type names is read as well, and the static call still works.
            var plain = HelperJson.ToObject<EncoderConfigureRequest>("{\"EncoderMacAddress\":\"0A1B2C3D4E5F\",\"TransactionID\":\"7\",\"ConfigureEncoderPayload\":\"AQID\"}");
            Assert.Equal(new byte[] { 1, 2, 3 }, plain.ConfigureEncoderPayload);
        }

        [Fact]
        public void ABrokenRequestStringThrows()
        {
            Assert.ThrowsAny<JsonException>(() => "{not json".ToObject<EncoderEncodeKeyRequest>());
            // A body naming another type is refused rather than read as the wrong request.
            var other = HelperJson.ToJson(new EncoderConfigureRequest { TransactionID = "1" });
            Assert.ThrowsAny<JsonException>(() => other.ToObject<EncoderEncodeKeyRequest>());
        }
    }
}
