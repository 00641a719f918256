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
    }
}
