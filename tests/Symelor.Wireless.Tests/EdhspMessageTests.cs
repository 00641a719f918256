using System;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class EdhspMessageTests
    {
        private static M_eDHSP RoundTrip(M_eDHSP sent)
        {
            var received = new M_eDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(false), false));
            return received;
        }

        private static byte[] Mac(int last)
        {
            return new byte[] { 0x00, 0x11, 0x22, 0x33, 0x44, (byte)last };
        }

        private static eDHSP_GatewayRouterStatus.ControllerStatusInfo Controller(int i)
        {
            return new eDHSP_GatewayRouterStatus.ControllerStatusInfo
            {
                m_ControlerType = 0x0A, m_NodeID = (ushort)i, m_DSTOffset = -60 * i, m_StatusGatewayMAC = Mac(i)
            };
        }

        [Theory]
        [InlineData(0)]
        [InlineData(1)]
        [InlineData(2)]
        public void GatewayRouterStatus_KeepsEachControllerOnceWithItsMacTypeAndOffset(int count)
        {
            var sent = new M_eDHSP(eMessageClass.GatewayRouterStatus);
            var status = (eDHSP_GatewayRouterStatus)sent.GetMessage();
            for (int i = 1; i <= count; i++)
            {
                Assert.True(status.AddToList(Controller(i)));
                Assert.False(status.AddToList(Controller(i)));
            }

            var back = ((eDHSP_GatewayRouterStatus)RoundTrip(sent).GetMessage()).GetControllerList();
            Assert.Equal(count, back.Count);
            for (int i = 1; i <= count; i++)
            {
                Assert.Equal(Mac(i), back[i - 1].m_StatusGatewayMAC);
                Assert.Equal(0x0A, back[i - 1].m_ControlerType);
                Assert.Equal(-60 * i, back[i - 1].m_DSTOffset);
            }
        }

        [Fact]
        public void LockControl_AuditDateRangeIsKeptWhenReceivedAndSentOn()
        {
            var sent = new M_eDHSP(eMessageClass.LockControl);
            ((eDHSP_LockControl)sent.GetMessage()).SetAuditDateTime(1700000000, 1700086400);

            var received = RoundTrip(sent);
            Assert.Equal(eDHSP_LockControl.eAuditActionType.BySelectedDates, ((eDHSP_LockControl)received.GetMessage()).AuditActionType);
            var sentOn = (eDHSP_LockControl)RoundTrip(received).GetMessage();
            Assert.Equal(1700000000u, sentOn.AuditStartDateTime);
            Assert.Equal(1700086400u, sentOn.AuditEndDateTime);
        }

        [Theory]
        [InlineData(0)]
        [InlineData(1)]
        public void LockIdentification_KeepsAnOnlyLockWithItsType(int count)
        {
            var sent = new M_eDHSP(eMessageClass.LockIdentification);
            if (count == 1)
            {
                ((eDHSP_LockIdentification)sent.GetMessage()).AddToList(new eDHSP_LockIdentification.LockInfo
                {
                    m_LockSerialNumber = new byte[] { 1, 2, 3, 4, 5 }, m_NodeID = 7, m_LockModel = "M", m_LockFWVersion = "1.0",
                    m_LockBootVersion = "1.0", m_LockType = 0x12, m_ZigBeeMAC = new byte[8]
                });
            }

            var back = ((eDHSP_LockIdentification)RoundTrip(sent).GetMessage()).GetLockList();
            Assert.Equal(count, back.Count);
            if (count == 1)
            {
                Assert.Equal(7, back[0].m_NodeID);
                Assert.Equal(0x12, back[0].m_LockType);
            }
        }

        [Fact]
        public void LockAudit_SendsTheCrcOfItsData()
        {
            var sent = new M_eDHSP(eMessageClass.LockAudit);
            byte[] data = { 1, 2, 3, 4, 5 };
            ((eDHSP_LockAudit)sent.GetMessage()).LockAuditData = data;

            // The CRC record is the last one before the closing 0xF0FF record and the frame's CRC.
            byte[] frame = sent.Serialize(false);
            Assert.Equal(CRCFirmware32.computeCRC32(0, ref data), BitConverter.ToUInt32(frame, frame.Length - 11));
        }

        [Fact]
        public void WriteMifareStandard_KeepsEachBlockWithItsKeyAndFlags()
        {
            var sent = new M_iDHSP(eEncoderMessageClass.WriteMIFAREStandard);
            var write = (iDHSP_WriteMIFAREStandard)sent.GetMessage();
            write.WriteEnd = true;
            write.AddToList();
            write.AddToList(new iDHSP_WriteMIFAREStandard.BlockInfo { m_KeyA = new byte[] { 1, 2, 3, 4, 5, 6 }, m_WriteBlockData = new byte[] { 4, 9 } });
            write.AddToList(new iDHSP_WriteMIFAREStandard.BlockInfo { m_WriteBlockData = new byte[] { 5, 8 } });

            var received = new M_iDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(false), false));
            var blocks = ((iDHSP_WriteMIFAREStandard)received.GetMessage()).GetBlockList();
            Assert.Equal(3, blocks.Count);
            Assert.True(blocks[0].m_WriteEnd);
            Assert.Equal(new byte[] { 1, 2, 3, 4, 5, 6 }, blocks[1].m_KeyA);
            Assert.Equal(new byte[] { 4, 9 }, blocks[1].m_WriteBlockData);
            Assert.False(blocks[2].m_WriteEnd);
            Assert.Null(blocks[2].m_KeyA);
        }

        [Fact]
        public void EncoderIdentification_VersionWithoutAZeroDigitReadsAsItsHexText()
        {
            var sent = new M_iDHSP(eEncoderMessageClass.EncoderIdentify);
            ((iDHSP_EncoderIdentification)sent.GetMessage()).EncoderVersion = 0x0212;

            var received = new M_iDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(false), false));
            Assert.Equal("212", ((iDHSP_EncoderIdentification)received.GetMessage()).EncoderVersionStr);
        }
    }
}
