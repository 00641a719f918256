using System;
using System.Text;
using System.Xml;
using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class HubTests
    {
        private static CM_DHSP KeyUsedMessage()
        {
            var msg = new CM_DHSP();
            msg.eMessageType = eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED;
            Assert.True(msg.CreateKeyUsedMessage(7, 300, 4, 12, 2, 0x08, 1000, 2000, 55));
            msg.TransactionID = 99;
            msg.HubID = 3;
            return msg;
        }

        [Fact]
        public void HubStructure_RoundTrips()
        {
            var sent = KeyUsedMessage();
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, sent.Serialize());

            var received = new CM_DHSP { BinPayload = sent.BinPayload };
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, received.DeSerialize());
            Assert.Equal(eMHAL_MSG_TYPE.MHAL_MSG_CLASS_KEY_USED, received.eMessageType);
            Assert.Equal(99u, received.TransactionID);
            Assert.Equal(3, received.HubID);
            Assert.Equal(4, received.KeyUsed_Level);
            Assert.Equal(7, received.KeyUsed_ID);
        }

        [Fact]
        public void Control4Envelope_CarriesTheMessageForTheDevice()
        {
            var msg = KeyUsedMessage();
            msg.ExternalDeviceID = 42;
            Assert.Equal(eCM_DHSP_ErrorCodes.DHSP_VALID, msg.Serialize());

            byte[] envelope = msg.XmlC4Payload;
            Assert.Equal(0, envelope[envelope.Length - 1]);
            var soap = new XmlDocument();
            soap.LoadXml(Encoding.UTF8.GetString(envelope, 0, envelope.Length - 1));
            Assert.Equal("SendToDevice", soap.DocumentElement.GetAttribute("name"));
            Assert.Equal("42", soap.SelectSingleNode("/c4soap/param[@name='iddevice']").InnerText);
            XmlNode command = soap.SelectSingleNode("/c4soap/param[@name='data']/devicecommand");
            Assert.Equal("Messenger", command.SelectSingleNode("command").InnerText);
            XmlNode param = command.SelectSingleNode("params/param");
            Assert.Equal("DHSP", param.SelectSingleNode("name").InnerText);
            Assert.Equal(msg.BinPayload, Convert.FromBase64String(param.SelectSingleNode("value/static").InnerText));
        }
    }
}
