using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using Symelor.Framework.USBDevices.Lib;
using Symelor.Stubs.Hid;
using usblib.HID;
using Xunit;

namespace Symelor.Devices.Tests
{
    /// <summary>
    /// One stand-in encoder on the stand-in bus and USBEncoderLib (a process-wide singleton)
    /// listening to it, shared by the USB device library tests.
    /// </summary>
    public sealed class UsbEncoderFixture : IDisposable
    {
        public const string Mac = "0A1B2C3D4E5F";
        public static readonly byte[] IdentifyRequest = Frame(0x10, 40);

        public UsbEncoderFixture()
        {
            NativeMethods.EntryPoints = new StandInHidEntryPoints();
            Port = new StandInUsbEncoderPort(Mac);
            StandInHidBus.Attach(Port);

            var lib = USBEncoderLib.Instance;
            lib.ConsumerCallback = message => FromEncoder.Add(message);
            lib.IdentifyConsumerCallback = mac =>
            {
                IdentifyCalls.Enqueue(mac);
                return IdentifyRequest;
            };
            lib.InternalEncoderStatusCallback = status => StatusCalls.Enqueue(status);
            lib.EncoderConnectionStatusCallback = (online, mac) => ConnectionCalls.Enqueue(Tuple.Create(online, mac));
            lib.StartListenToEncoder();
        }

        public StandInUsbEncoderPort Port { get; }
        public BlockingCollection<byte[]> FromEncoder { get; } = new BlockingCollection<byte[]>();
        public ConcurrentQueue<string> IdentifyCalls { get; } = new ConcurrentQueue<string>();
        public ConcurrentQueue<uint> StatusCalls { get; } = new ConcurrentQueue<uint>();
        public ConcurrentQueue<Tuple<bool, string>> ConnectionCalls { get; } = new ConcurrentQueue<Tuple<bool, string>>();

        /// <summary>A DHSP-shaped frame: sync A1 B2 C3 D4, total length, then a marker and filler.</summary>
        public static byte[] Frame(byte marker, int length)
        {
            var frame = new byte[length];
            frame[0] = 0xA1; frame[1] = 0xB2; frame[2] = 0xC3; frame[3] = 0xD4;
            BitConverter.GetBytes(length).CopyTo(frame, 4);
            frame[8] = marker;
            for (var i = 9; i < length; i++)
            {
                frame[i] = (byte)(i * 7);
            }

            return frame;
        }

        public static bool WaitFor(Func<bool> condition, int timeoutMs = 10000)
        {
            var deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (DateTime.UtcNow < deadline)
            {
                if (condition())
                {
                    return true;
                }

                Thread.Sleep(20);
            }

            return condition();
        }

        public void Dispose()
        {
            // The encoder is unplugged and the singleton's listener stopped, so the runner can exit.
            StandInHidBus.Detach(Port);
            USBEncoderLib.Instance.Dispose();
        }
    }

    /// <summary>Symelor.Framework.USBDevices.Lib: USBEncoderLib's handshake state machine, fed report bytes by a stand-in encoder.</summary>
    public class UsbEncoderLibTests : IClassFixture<UsbEncoderFixture>
    {
        private readonly UsbEncoderFixture _f;

        public UsbEncoderLibTests(UsbEncoderFixture fixture)
        {
            _f = fixture;
            Assert.True(UsbEncoderFixture.WaitFor(() => USBEncoderLib.Instance.EncoderOnline), "encoder never came online");
        }

        [Fact]
        public void OnStartItIdentifiesTheEncoderByItsSerialNumber()
        {
            Assert.Contains(UsbEncoderFixture.Mac, _f.IdentifyCalls);
            Assert.True(UsbEncoderFixture.WaitFor(() => _f.Port.ReceivedMessages.Any(m => m.SequenceEqual(UsbEncoderFixture.IdentifyRequest))));
            Assert.Equal(UsbEncoderFixture.Mac, USBEncoderLib.Instance.GetMACAddress(USBEncoderLib.eDeviceType.Encoder));
            Assert.Equal("49153", USBEncoderLib.Instance.GetEncoderProdId());
            Assert.Equal(string.Empty, USBEncoderLib.Instance.GetMACAddress(USBEncoderLib.eDeviceType.Hub));
        }

        [Fact]
        public void SendingRunsEnqAckDataAndMessageAck()
        {
            var message = UsbEncoderFixture.Frame(0x21, 70); // 32 + 32 + 6 bytes on the wire
            USBEncoderLib.Instance.SendMessage(message);

            // SendMessage returns only after the encoder's DHSP acknowledgement; the encoder then
            // holds the whole message, put together from three reports.
            Assert.Contains(_f.Port.ReceivedMessages, m => m.SequenceEqual(message));
        }

        [Fact]
        public void EncoderInitiatedMessagesReachTheConsumer()
        {
            while (_f.FromEncoder.TryTake(out _))
            {
            }

            var message = UsbEncoderFixture.Frame(0x33, 100);
            _f.Port.SendMessage(message);

            byte[] received;
            Assert.True(_f.FromEncoder.TryTake(out received, 10000), "no message reached the consumer");
            Assert.Equal(message, received);
        }

        [Fact]
        public void ANullMessageIsRefused()
        {
            Assert.Throws<ArgumentNullException>(() => USBEncoderLib.Instance.SendMessage(null));
            Assert.Throws<ArgumentNullException>(() => USBEncoderLib.Instance.SendInternalMessage(null));
        }

        [Fact]
        public void AnEncoderThatDoesNotAnswerTheHandshakeTimesOut()
        {
            _f.Port.AnswerReports = false;
            try
            {
                var ex = Assert.Throws<TimeoutException>(() => USBEncoderLib.Instance.SendMessage(UsbEncoderFixture.Frame(0x55, 40)));
                Assert.Contains("ENQ", ex.Message);
            }
            finally
            {
                _f.Port.AnswerReports = true;
            }

            // The bus is free again: the next exchange goes through.
            var message = UsbEncoderFixture.Frame(0x56, 40);
            USBEncoderLib.Instance.SendMessage(message);
            Assert.Contains(_f.Port.ReceivedMessages, m => m.SequenceEqual(message));
        }

        [Fact]
        public void UnpluggingReportsOfflineAndReplugIdentifiesAgain()
        {
            var identifiesBefore = _f.IdentifyCalls.Count;
            StandInHidBus.Detach(_f.Port);

            Assert.True(UsbEncoderFixture.WaitFor(() => _f.ConnectionCalls.Any(c => !c.Item1 && c.Item2 == UsbEncoderFixture.Mac)));
            Assert.Contains(1u, _f.StatusCalls);
            Assert.True(UsbEncoderFixture.WaitFor(() => !USBEncoderLib.Instance.EncoderOnline));

            StandInHidBus.Attach(_f.Port);
            Assert.True(UsbEncoderFixture.WaitFor(() => USBEncoderLib.Instance.EncoderOnline && _f.IdentifyCalls.Count > identifiesBefore));
        }
    }
}
