using Symelor.Wireless.BLayer.WirelessTools;
using Xunit;

namespace Symelor.Wireless.Tests
{
    public class XdhspMessageTests
    {
        private static T RoundTrip<T>(M_XDHSP sent) where T : XDHSP
        {
            var received = new M_XDHSP();
            Assert.True(received.DeSerialize(sent.Serialize(false), false));
            return (T)received.GetMessage();
        }

        [Fact]
        public void LockStatus_KeepsAnOnlyRecordAndAddsNoneWhenEmpty()
        {
            var status = new M_XDHSP(eMessageClass.LockStatus);
            ((XDHSP_LockStatus)status.GetMessage()).AddToList(new XDHSP_LockStatus.ControllerInfo { m_DeviceID = 7, m_LockModel = new byte[] { 1 } });
            Assert.Equal(7, Assert.Single(RoundTrip<XDHSP_LockStatus>(status).GetControllerList()).m_DeviceID);
            Assert.Empty(RoundTrip<XDHSP_LockStatus>(new M_XDHSP(eMessageClass.LockStatus)).GetControllerList());
        }

        [Fact]
        public void ZacRequest_KeepsTheZacCodeAsReceived()
        {
            var zac = new M_XDHSP(eMessageClass.ZacRequest);
            ((XDHSP_ZACRequest)zac.GetMessage()).LockZACID = 0x00A1B2C3;
            Assert.Equal(0x00A1B2C3u, RoundTrip<XDHSP_ZACRequest>(zac).LockZACID);
        }

        [Fact]
        public void FirmwareDownloadCompleted_SendsOnlyTheUpdateTypeAndTransactionID()
        {
            var fw = (XDHSP_FirmwareUpgrade)new M_XDHSP(eMessageClass.ZigbeeFirmwareMiscControl).GetMessage();
            fw.FirmwareUpdate = (byte)eFWARE_UPDATE_TYPE.MHAL_FW_TYPE_DOWNLOAD_COMPLETED;
            ushort count;
            fw.XSerialize(out count, false);
            Assert.Equal(2, count);
        }
    }
}
