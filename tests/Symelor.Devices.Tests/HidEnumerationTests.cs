using System;
using System.IO;
using System.Linq;
using Symelor.Stubs.Hid;
using usblib.HID;
using Xunit;

namespace Symelor.Devices.Tests
{
    /// <summary>
    /// usblib.HID: HIDManager's enumeration and connection, through the stand-in entry points. The devices
    /// here carry other IDs than the encoder's, so USBEncoderLib (alive in this process once its
    /// tests ran) leaves them alone.
    /// </summary>
    public class HidEnumerationTests : IDisposable
    {
        private sealed class EchoDevice : StandInHidDevice
        {
            public EchoDevice(ushort vid, ushort pid, string serial, string product) : base(vid, pid, serial, product)
            {
            }

            protected override void OnReport(byte[] payload)
            {
                var answer = new byte[payload.Length];
                for (var i = 0; i < payload.Length; i++)
                {
                    answer[i] = (byte)(payload[i] + 1);
                }

                SendReport(answer);
            }
        }

        private readonly IHidEntryPoints _previous;

        public HidEnumerationTests()
        {
            _previous = NativeMethods.EntryPoints;
            NativeMethods.EntryPoints = new StandInHidEntryPoints();
        }

        public void Dispose()
        {
            foreach (var device in StandInHidBus.Snapshot())
            {
                StandInHidBus.Detach(device);
            }

            NativeMethods.EntryPoints = _previous;
        }

        [Fact]
        public void ListsThePluggedDevicesWithTheirIdentity()
        {
            using (var encoder = new EchoDevice(0x16C0, 0x05DF, "00112233AABB", "Stand-in device"))
            using (var other = new EchoDevice(0x046d, 0xc077, "", "Some mouse"))
            {
                StandInHidBus.Attach(encoder);
                StandInHidBus.Attach(other);

                var all = HIDManager.GetInfoSets();
                Assert.Equal(2, all.Count);

                var found = HIDManager.GetInfoSets(0x16C0, 0x05DF).Single();
                Assert.Equal(encoder.DevicePath, found.DevicePath);
                Assert.Equal((ushort)0x16C0, found.VenderID);
                Assert.Equal((ushort)0x05DF, found.ProductID);
                Assert.Equal("00112233AABB", found.SerialNumber);
                Assert.Equal("Stand-in device", found.ProductString);
                Assert.Equal((ushort)33, found.InputReportByteLength);
                Assert.Equal((ushort)33, found.OutputReportByteLength);

                // A device without a serial number gives an empty string, not an error.
                Assert.Equal(string.Empty, HIDManager.GetInfoSets(0x046d).Single().SerialNumber);
            }
        }

        [Fact]
        public void FiltersOutOtherDevicesAndUnpluggedOnes()
        {
            using (var encoder = new EchoDevice(0x16C0, 0x05DF, "00112233AABB", "Stand-in device"))
            {
                StandInHidBus.Attach(encoder);
                Assert.Empty(HIDManager.GetInfoSets(0x16C0, 0x05DE));
                Assert.Empty(HIDManager.GetInfoSets(1, 0));

                StandInHidBus.Detach(encoder);
                Assert.Empty(HIDManager.GetInfoSets(0x16C0, 0x05DF));
            }
        }

        [Fact]
        public void WithoutTheWindowsDllsTheListIsEmpty()
        {
            // The Windows entry points are not on this machine: GetInfoSets swallows the failure
            // and lists nothing, which USBEncoderLib reads as "no encoder".
            NativeMethods.EntryPoints = new NativeMethods.Win32();
            var list = HIDManager.GetInfoSets(0x16C0, 0x05DF);
            Assert.NotNull(list);
            Assert.Empty(list);
        }
    }
}
