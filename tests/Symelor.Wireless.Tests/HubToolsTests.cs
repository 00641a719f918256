using System;
using System.Net;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class HubToolsTests
    {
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
