using System;
using System.Linq;
using System.Text;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class DhspTests
    {
        private static readonly DateTime Time = new DateTime(2024, 5, 6, 7, 8, 9);
        private static readonly byte[] Mac = { 0x00, 0x11, 0x22, 0x33, 0x44, 0x55 };

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void EncoderMessage_RoundTripsThroughItsWrapper(bool encrypt)
        {
            var sent = new M_iDHSP(eEncoderMessageClass.MiscellaneousControl);
            var misc = (iDHSP_MiscellaneousControl)sent.GetMessage();
            misc.TransactionID = 77;
            misc.MessageSequence = 5;
            misc.MessageTime = Time;
            misc.EncoderUniqueID = Mac;
            misc.SetCardRemovalDetection = true;
            misc.CardRemovedWaitVal = 9;
            byte[] bytes = sent.Serialize(encrypt);

            var received = new M_iDHSP();
            Assert.True(received.DeSerialize(bytes, encrypt));
            var back = (iDHSP_MiscellaneousControl)received.GetMessage();
            Assert.Equal(eEncoderMessageClass.MiscellaneousControl, received.GetMessageClass());
            Assert.Equal(77u, back.TransactionID);
            Assert.Equal(5u, back.MessageSequence);
            Assert.Equal(Time, back.MessageTime);
            Assert.Equal(Mac, back.EncoderUniqueID);
            Assert.True(back.SetCardRemovalDetection);
            Assert.Equal(9, back.CardRemovedWaitVal);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void LockEvent_RoundTripsThroughItsWrapper(bool encrypt)
        {
            var sent = new M_eDHSP(eMessageClass.RFState);
            var rf = (eDHSP_LockRFState)sent.GetMessage();
            rf.TransactionID = 12;
            rf.GatewayUniqueID = Mac;
            rf.Priority = 3;
            rf.LockRFState = (byte)eDHSP_LockRFState.eLockRFState.ONLINE;

            var received = new M_eDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(encrypt), encrypt));
            var back = (eDHSP_LockRFState)received.GetMessage();
            Assert.Equal(eMessageClass.RFState, received.GetMessageClass());
            Assert.Equal(12u, back.TransactionID);
            Assert.Equal(Mac, back.GatewayUniqueID);
            Assert.Equal(3, back.Priority);
            Assert.Equal((byte)eDHSP_LockRFState.eLockRFState.ONLINE, back.LockRFState);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void LegacyMessage_RoundTripsThroughItsWrapper(bool encrypt)
        {
            var sent = new M_XDHSP(eMessageClass.RFState);
            var rf = (XDHSP_LockRFState)sent.GetMessage();
            rf.TransactionID = 34;
            rf.GatewayID = 2;
            rf.DeviceType = eDeviceTypes.Lock;
            rf.OperatorName = "OPERATOR";
            rf.LockID = 501;
            rf.LockRFState = (byte)XDHSP_LockRFState.eLockRFState.DELETE;

            var received = new M_XDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(encrypt), encrypt));
            var back = (XDHSP_LockRFState)received.GetMessage();
            Assert.Equal(34u, back.TransactionID);
            Assert.Equal(2, back.GatewayID);
            Assert.Equal(eDeviceTypes.Lock, back.DeviceType);
            Assert.Equal("OPERATOR", back.OperatorName);
            Assert.Equal(501, back.LockID);
            Assert.Equal((byte)XDHSP_LockRFState.eLockRFState.DELETE, back.LockRFState);
        }

        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void MultiSegmentMessage_RoundTripsThroughItsWrapper(bool encrypt)
        {
            var sent = new M_uDHSP(eMultiSegmentMessageClass.Gateway_Configuration, eWirelessTechnology.Norravio);
            var cfg = (uDHSP_GatewayConfiguration)sent.GetMessage();
            cfg.TransactionID = 56;
            cfg.ServerStaticIP = 0x0A000001;
            cfg.ServerPort = 8740;
            cfg.DeviceStaticIP = 0x0A000002;
            cfg.ChannelMask = 0x03FFF800;

            var received = new M_uDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(encrypt), encrypt));
            var back = (uDHSP_GatewayConfiguration)received.GetMessage();
            Assert.Equal(eWirelessTechnology.Norravio, back.WirelessTechnology);
            Assert.Equal(56u, back.TransactionID);
            Assert.Equal(0x0A000001u, back.ServerStaticIP);
            Assert.Equal(8740u, back.ServerPort);
            Assert.Equal(0x0A000002u, back.DeviceStaticIP);
            Assert.Equal(0x03FFF800u, back.ChannelMask);
        }

        private static byte[] LockStateFrame(bool encrypt)
        {
            var msg = new M_XDHSP(eMessageClass.RFState);
            ((XDHSP_LockRFState)msg.GetMessage()).LockID = 501;
            return msg.Serialize(encrypt);
        }

        [Fact]
        public void Frame_IsRefusedWhenCorruptShortOrOfUnknownClass()
        {
            byte[] frame = LockStateFrame(false);
            Assert.True(new M_XDHSP().DeSerialize(frame, false));

            byte[] corrupt = (byte[])frame.Clone();
            corrupt[XDHSP.M_XDHSP_HEADER_SIZE + XDHSP.M_XDHSP_HEADER_SIZE_EXTENDED + 3] ^= 0xFF;
            Assert.False(new M_XDHSP().DeSerialize(corrupt, false));

            byte[] shortFrame = new byte[frame.Length - 4];
            Array.Copy(frame, shortFrame, shortFrame.Length);
            Assert.False(new M_XDHSP().DeSerialize(shortFrame, false));
            Assert.False(new M_XDHSP().DeSerialize(new byte[] { 0xA1, 0xB2, 0xC3 }, false));

            // A class without a message (0x0006), under a CRC that fits it.
            byte[] unknown = (byte[])frame.Clone();
            BitConverter.GetBytes((ushort)0x0006).CopyTo(unknown, 8);
            byte[] covered = unknown.Take(unknown.Length - 4).ToArray();
            BitConverter.GetBytes(CRCFirmware32.computeCRC32(0, ref covered)).CopyTo(unknown, unknown.Length - 4);
            Assert.False(new M_XDHSP().DeSerialize(unknown, false));
        }

        [Fact]
        public void EncryptedFrame_KeepsSyncAndLengthAndNeedsTheFlag()
        {
            byte[] plain = LockStateFrame(false);
            byte[] encrypted = LockStateFrame(true);
            Assert.Equal(plain.Length, encrypted.Length);
            Assert.Equal(plain.Take(8), encrypted.Take(8));
            Assert.NotEqual(plain, encrypted);
            Assert.False(new M_XDHSP().DeSerialize(encrypted, false));
            Assert.True(new M_XDHSP().DeSerialize(encrypted, true));
        }
    }
}
