using System;
using System.Net;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class HubToolsTests
    {
        [Fact]
        public void HubStats_ReadEachDeviceFromItsOwnBlock()
        {
            var stats = new HubStatsInfo(
                "ID = 117   node  3 buf 0  <connect>  3 handle\n" +
                "Reg @ Mon Feb  2 09:10:31 2007\n" +
                "Offline count         4\n" +
                "RSSI  hub      37     in   37   RSSI  lock      35      out  35\n" +
                "ID = 118   node  4 buf 0  <connect>  3 handle\n" +
                "Reg @ Tue Mar 13 10:11:12 2007\n" +
                "Offline count         1\n" +
                "RSSI  hub      40     in   40   RSSI  lock      38      out  38\n" +
                "Poll: Missed    7\n");

            Assert.Equal(2, stats.EffectiveCT);
            Assert.Equal(new DateTime(2007, 2, 2, 9, 10, 31), stats.Device[0].RegDateTime);
            Assert.Equal(0, stats.Device[0].PollMissedCT);
            Assert.Equal(7, stats.Device[1].PollMissedCT);
        }

        [Fact]
        public void CommissionMessage_CarriesTheRegisteredHubIP()
        {
            var sent = new CM_DHSP();
            sent.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_COMISSION_HUB;
            sent.CommissionRegisteredHubIP = IPAddress.Parse("10.1.2.3");
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, sent.Serialize());

            var received = new CM_DHSP { BinPayload = sent.BinPayload };
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, received.DeSerialize());
            Assert.Equal(IPAddress.Parse("10.1.2.3"), received.CommissionRegisteredHubIP);
        }

        [Fact]
        public void DeviceAssign_WithTheOfflineFlag_IsADeviceLeave()
        {
            var sent = new CM_DHSP();
            sent.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_DEVICE_ASSIGN;
            sent.DeviceJoiningFlag = (byte)eDeviceAssocFlag.MHAL_DEVICE_OFFLINE_FLAG;
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, sent.Serialize());

            var received = new CM_DHSP { BinPayload = sent.BinPayload };
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, received.DeSerialize());
            Assert.True(received.DeviceAssignIsDeviceLeave);
            Assert.False(received.DeviceAssignIsDeviceJoin);
        }

        [Fact]
        public void CancelCodeAndCancelTemporaryCard_AreTwoCommands()
        {
            Assert.Equal("RequestCancelCode", eWirelessCommandType.RequestCancelCode.ToString());
            Assert.Equal("RequestCancelTemporaryCard", eWirelessCommandType.RequestCancelTemporaryCard.ToString());
        }

        [Fact]
        public void KeyBuffer_OfWrongLength_IsRefused()
        {
            var msg = new CM_DHSP();
            string sRef = null;
            byte level = 0, keyID = 0;
            ushort index = 0, sequence = 0;
            Assert.False(msg.GetSetKEYRef(new byte[5], ref sRef));
            Assert.Null(sRef);
            Assert.False(msg.GetKEYRefQualifier(new byte[5], ref level, ref index, ref sequence, ref keyID));
        }
    }
}
