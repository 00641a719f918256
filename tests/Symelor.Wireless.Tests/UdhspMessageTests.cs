using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class UdhspMessageTests
    {
        private static T RoundTrip<T>(M_uDHSP sent) where T : uDHSP
        {
            var received = new M_uDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(false), false));
            return (T)received.GetMessage();
        }

        [Fact]
        public void GatewayConfiguration_SendsServerAndLocalDomainName()
        {
            var sent = new M_uDHSP(eMultiSegmentMessageClass.Gateway_Configuration, eWirelessTechnology.Zigbee);
            var cfg = (uDHSP_GatewayConfiguration)sent.GetMessage();
            cfg.ServerName = "pms";
            cfg.LocalDomainName = "hotel";

            var back = RoundTrip<uDHSP_GatewayConfiguration>(sent);
            Assert.Equal("pms", back.ServerName);
            Assert.Equal("hotel", back.LocalDomainName);
        }

        [Fact]
        public void GatewayRouterIdentification_KeepsItsOnlyControllerAndItsType()
        {
            var sent = new M_uDHSP(eMultiSegmentMessageClass.Gateway_Identification, eWirelessTechnology.Zigbee);
            var id = (uDHSP_GatewayRouterIdentification)sent.GetMessage();
            id.AddToList(new uDHSP_GatewayRouterIdentification.ControllerInfo { m_ControllerType = 0x1A, m_ZigBeeNodeID = 7 });

            var only = Assert.Single(RoundTrip<uDHSP_GatewayRouterIdentification>(sent).GetControllerList());
            Assert.Equal(0x1A, only.m_ControllerType);
            Assert.Equal(7, only.m_ZigBeeNodeID);
        }
    }
}
