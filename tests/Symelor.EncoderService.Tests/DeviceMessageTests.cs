using System;
using System.Linq;
using Symelor.Framework.DeviceMessage.Lib;
using Symelor.Lodging.Mifare.Common;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.EncoderService.Tests
{
    /// <summary>Symelor.Framework.DeviceMessage.Lib: the encoder message builders and parsers, over the wireless library's serialization.</summary>
    public class DeviceMessageTests
    {
        private const string Mac = "0A:1B:2C:3D:4E:5F";
        private static readonly byte[] MacBytes = { 0x0A, 0x1B, 0x2C, 0x3D, 0x4E, 0x5F };
        private static SymelorEncoderMessagesHelper Helper => SymelorEncoderMessagesHelper.Instance;

        private static byte[] Frame(iDHSP message)
        {
            var meta = new M_iDHSP(message.MessageClass);
            meta.SetMessage(message);
            return meta.Serialize(true);
        }

        [Fact]
        public void RequestIdentifyIsAValidMiscellaneousMessage()
        {
            uint sequence;
            var bytes = Helper.BuildRequestIdentifyMessage(new SymelorEncoderMessageData { MACAddress = Mac, TransactionID = "77" }, out sequence);

            Assert.True(Helper.IdentifyEncoderMessageStartSync(bytes));
            Assert.Equal(bytes.Length, Helper.GetMessageLength(bytes));
            Assert.Equal(eEncoderMessageClass.MiscellaneousControl, Helper.IdentifyMessageClass(bytes));
            Assert.True(Helper.ValidateOutgoingMessage(bytes, 4));
            Assert.False(Helper.ValidateOutgoingMessage(bytes, 1));

            var misc = Helper.ReadEncoderMiscellaneousMessage(bytes);
            Assert.True(misc.RequestIdentify);
            Assert.Equal(77u, misc.TransactionID);
            Assert.Equal(sequence, misc.MessageSequence);
            Assert.Equal(MacBytes, misc.EncoderUniqueID);
        }

        [Fact]
        public void CardDetectRemovalEraseAndTimeCarryTheirFlags()
        {
            var data = new SymelorEncoderMessageData { MACAddress = Mac, TransactionID = "5" };
            uint sequence;

            var detect = Helper.ReadEncoderMiscellaneousMessage(Helper.BuildCardDetectMessage(data, out sequence));
            Assert.True(detect.SetCardPresenceDetection);
            Assert.Equal(10, detect.CardPresenceWaitVal);

            var removal = Helper.ReadEncoderMiscellaneousMessage(Helper.BuildCardRemovalWaitMessage(data, out sequence));
            Assert.True(removal.SetCardRemovalDetection);
            Assert.Equal(30, removal.CardRemovedWaitVal);

            Assert.True(Helper.ReadEncoderMiscellaneousMessage(Helper.BuildCardEraseMessage(data, out sequence)).EraseCard);
            var time = Helper.BuildEncoderTimeMessage(data, out sequence);
            Assert.True(Helper.ValidateOutgoingMessage(time, 1));
        }

        [Fact]
        public void IdentificationFromTheEncoderIsRead()
        {
            var id = (iDHSP_EncoderIdentification)new M_iDHSP(eEncoderMessageClass.EncoderIdentify).GetMessage();
            id.EncoderUniqueID = MacBytes;
            id.TransactionID = 3;
            id.EncoderVersion = 0x0301;
            id.Label = "Desk encoder";
            id.ServerIP = 0x0100007F;

            var read = Helper.ReadEncoderIdentificationMessage(Frame(id));
            Assert.NotNull(read);
            Assert.Equal(MacBytes, read.EncoderUniqueID);
            Assert.Equal((ushort)0x0301, read.EncoderVersion);
            Assert.Equal("3.1", read.EncoderVersionStr);
            Assert.Equal("Desk encoder", read.Label);
            Assert.Equal(3u, read.TransactionID);
        }

        [Fact]
        public void ReadResultAndTransactionStatusFromTheEncoderAreRead()
        {
            var status = (iDHSP_TransactionStatus)new M_iDHSP(eEncoderMessageClass.TransactionStatus).GetMessage();
            status.EncoderUniqueID = MacBytes;
            status.TransactionID = 9;
            status.TransStatus = iDHSP_TransactionStatus.eTransactionStatus.Failed;
            status.ErrorCode = 0x21;
            status.ErrorString = "No card";

            var readStatus = Helper.ReadEncoderTransactionStatusMessage(Frame(status));
            Assert.Equal(iDHSP_TransactionStatus.eTransactionStatus.Failed, readStatus.TransStatus);
            Assert.Equal(0x21u, readStatus.ErrorCode);
            Assert.Equal("No card", readStatus.ErrorString);
            Assert.Equal(9u, readStatus.TransactionID);

            var result = (iDHSP_ReadMIFAREResult)new M_iDHSP(eEncoderMessageClass.ReadMIFAREResult).GetMessage();
            result.EncoderUniqueID = MacBytes;
            result.TransactionID = 10;
            result.ReadStatus = iDHSP_ReadMIFAREResult.eReadResult.Success;
            for (var block = 0; block < 4; block++)
            {
                result.CompleteBlockDataRead = Enumerable.Repeat((byte)block, result.CompleteBlockDataReadLength).ToArray();
                result.AddToList();
            }

            var readResult = Helper.ReadMifareResultMessage(Frame(result));
            Assert.Equal(iDHSP_ReadMIFAREResult.eReadResult.Success, readResult.ReadStatus);
            var blocks = readResult.GetBlockList();
            Assert.Equal(4, blocks.Count);
            Assert.Equal(3, blocks[3].m_CompleteBlockDataRead[2]);
        }

        [Fact]
        public void ReadersGiveNullForTheWrongClassOrNoFrame()
        {
            uint sequence;
            var misc = Helper.BuildCardDetectMessage(new SymelorEncoderMessageData { MACAddress = Mac, TransactionID = "1" }, out sequence);

            Assert.Null(Helper.ReadEncoderIdentificationMessage(misc));
            Assert.Null(Helper.ReadMifareResultMessage(misc));
            Assert.Null(Helper.ReadEncoderTransactionStatusMessage(misc));
            Assert.Null(Helper.ReadEncoderMiscellaneousMessage(null));
            Assert.Null(Helper.ReadEncoderMiscellaneousMessage(new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9 }));
            Assert.Equal(eEncoderMessageClass.UNDEFINDED, Helper.IdentifyMessageClass(new byte[40]));

            // A corrupted byte fails the CRC.
            misc[misc.Length - 6] ^= 0xFF;
            Assert.Null(Helper.ReadEncoderMiscellaneousMessage(misc));
        }

        [Fact]
        public void OutgoingMessagesValidateAndIncomingOnesAreRefused()
        {
            uint sequence;
            var data = new SymelorEncoderMessageData
            {
                MACAddress = Mac, TransactionID = "4", ServerName = "pms", ServerStaticIP = "10.0.0.2", DefaultGatewayIP = "10.0.0.1",
                SubnetMask = "255.255.255.0", DeviceStaticIP = "10.0.0.9", LocalDNSIP = "10.0.0.1"
            };

            Assert.True(Helper.ValidateOutgoingMessage(Helper.BuildDeviceConfigurationMessage(data)));
            Assert.True(Helper.ValidateOutgoingMessage(Helper.BuildPropertyCodeMessage(data, 4, out sequence)));
            Assert.True(Helper.ValidateOutgoingMessage(Helper.BuildReadMiFareExpressMessage(data, out sequence)));
            Assert.True(Helper.ValidateOutgoingMessage(Helper.BuildReadMifareStandardMessage(data, out sequence)));
            Assert.NotNull(Helper.BuildCancelMessage(data, out sequence));

            var status = (iDHSP_TransactionStatus)new M_iDHSP(eEncoderMessageClass.TransactionStatus).GetMessage();
            var ex = Assert.Throws<Exception>(() => Helper.ValidateOutgoingMessage(Frame(status)));
            Assert.Equal("Could not identify incoming DHSP message.", ex.Message);
        }

        [Fact]
        public void ConfigurationsBuiltAtOnceEachKeepTheirOwnEncoder()
        {
            var macs = new[] { "0A:00:00:00:00:01", "0A:00:00:00:00:02" };
            var wrong = 0;
            System.Threading.Tasks.Parallel.For(0, 2000, i =>
            {
                var bytes = Helper.BuildDeviceConfigurationMessage(new SymelorEncoderMessageData
                {
                    MACAddress = macs[i % 2], TransactionID = "4", ServerStaticIP = "10.0.0.2", DefaultGatewayIP = "10.0.0.1",
                    SubnetMask = "255.255.255.0", DeviceStaticIP = "10.0.0.9", LocalDNSIP = "10.0.0.1"
                });
                var meta = new M_iDHSP();
                if (!meta.DeSerialize(bytes, true) || ((iDHSP)meta.GetMessage()).EncoderUniqueID[5] != i % 2 + 1)
                    System.Threading.Interlocked.Increment(ref wrong);
            });
            Assert.Equal(0, wrong);
        }

        [Fact]
        public void AConfigurationCarriesTheGivenAddresses()
        {
            var meta = new M_iDHSP();
            Assert.True(meta.DeSerialize(Helper.BuildDeviceConfigurationMessage(new SymelorEncoderMessageData
            {
                MACAddress = Mac, TransactionID = "4", ServerStaticIP = "10.0.0.2", DefaultGatewayIP = "10.0.0.1",
                SubnetMask = "255.255.255.0", DeviceStaticIP = "10.0.0.9", LocalDNSIP = "10.0.0.3"
            }), true));
            var ec = (iDHSP_EncoderConfiguration)meta.GetMessage();
            Assert.Equal(new uint[] { 0x0A000002, 0x0A000001, 0xFFFFFF00, 0x0A000009, 0x0A000003 },
                new[] { ec.ACSServerStaticIP, ec.DefaultGatewayIP, ec.SubnetMask, ec.EncoderStaticIP, ec.LocalDNSIP });
        }

        [Fact]
        public void BuildersGiveNullOnBadInputAndIdentifyRethrows()
        {
            uint sequence;
            Assert.Null(Helper.BuildDeviceConfigurationMessage(new SymelorEncoderMessageData { MACAddress = Mac, ServerStaticIP = "not an address" }));
            Assert.Null(Helper.BuildCardDetectMessage(new SymelorEncoderMessageData { MACAddress = Mac, TransactionID = "x" }, out sequence));
            Assert.Null(Helper.BuildCardDetectMessage(null, out sequence));
            Assert.Throws<ArgumentNullException>(() => Helper.BuildRequestIdentifyMessage(null, out sequence));
        }

        [Fact]
        public void AnEncodeWritesEveryBlockButTheManufacturerBlock()
        {
            var image = Enumerable.Range(0, 1024).Select(i => (byte)(i / 16)).ToArray();
            uint sequence;
            var bytes = Helper.BuildWriteMifareStandardMessage(new SymelorEncoderMessageData
            {
                MACAddress = Mac, TransactionID = "12", CardSize = MifareCardSize.Classic_1K, KeyImage = image, CardUID = new byte[] { 4, 1, 2, 3 }
            }, out sequence);

            Assert.True(Helper.ValidateOutgoingMessage(bytes));
            var meta = new M_iDHSP();
            Assert.True(meta.DeSerialize(bytes, true));
            var write = (iDHSP_WriteMIFAREStandard)meta.GetMessage();
            var blocks = write.GetBlockList().Where(b => b.m_WriteBlockData != null && b.m_WriteBlockData.Length == 17).ToList();
            Assert.Equal(63, blocks.Count);
            Assert.DoesNotContain(blocks, b => b.m_WriteBlockData[0] == 0);
            var block63 = blocks.Single(b => b.m_WriteBlockData[0] == 63);
            Assert.Equal(63, block63.m_WriteBlockData[1]);

            // A size the writer does not know gives no message.
            Assert.Null(Helper.BuildWriteMifareStandardMessage(new SymelorEncoderMessageData
            {
                MACAddress = Mac, TransactionID = "12", CardSize = MifareCardSize.UltraLight, KeyImage = image, CardUID = new byte[4]
            }, out sequence));
        }
    }
}
