// Stand-in (stubs/Symelor.Stubs.Hid): the USB handshake side of a stand-in card encoder.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Threading;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// The USB side of a stand-in card encoder: the handshake the encoder speaks with
    /// USBEncoderLib over 33-byte HID reports (report ID 0 plus 32 bytes).
    ///
    /// Program to encoder: ENQ (05) - the encoder answers ACK (06) - the message follows in 32-byte
    /// pieces; a message starting with the DHSP sync A1 B2 C3 D4 carries its total length
    /// (little-endian) at bytes 4..7 - the encoder answers the DHSP acknowledgement F0 FE 30 00.
    /// Encoder to program: the same the other way round; when both send ENQ at once the encoder
    /// gives way, takes the program's message and tries its own again later.
    ///
    /// Whole messages from the program reach OnMessage, on a worker thread of their own, so an
    /// answer can be sent from there with SendMessage.
    /// </summary>
    public class StandInUsbEncoderPort : StandInHidDevice
    {
        public const ushort EncoderVendorId = 7446;
        public const ushort EncoderProductId = 49153;

        public const byte Enq = 0x05;
        public const byte Ack = 0x06;
        public static readonly byte[] DhspAck = { 0xF0, 0xFE, 0x30, 0x00 };

        private const int PayloadLength = 32;

        private enum PortState
        {
            Idle,
            Receiving,
            AwaitingAck,
            AwaitingDhspAck
        }

        private readonly object _sync = new object();
        private readonly AutoResetEvent _stageSignal = new AutoResetEvent(false);
        private readonly BlockingCollection<byte[]> _outgoing = new BlockingCollection<byte[]>();
        private readonly BlockingCollection<byte[]> _received = new BlockingCollection<byte[]>();
        private PortState _state = PortState.Idle;
        private MemoryStream _incoming;
        private int _incomingLength;
        private volatile bool _disposed;

        public StandInUsbEncoderPort(string serialNumber, string productString = "Symelor stand-in USB encoder",
            ushort vendorId = EncoderVendorId, ushort productId = EncoderProductId)
            : base(vendorId, productId, serialNumber, productString)
        {
            new Thread(SendLoop) { IsBackground = true, Name = "StandInEncoder sender" }.Start();
            new Thread(ReceiveLoop) { IsBackground = true, Name = "StandInEncoder handler" }.Start();
        }

        /// <summary>
        /// False makes the port deaf: no report is answered, not even the handshake.
        /// </summary>
        public bool AnswerReports { get; set; } = true;

        /// <summary>Every whole message the program has sent, oldest first.</summary>
        public ConcurrentQueue<byte[]> ReceivedMessages { get; } = new ConcurrentQueue<byte[]>();

        /// <summary>
        /// Queues a message to the program; it goes out as soon as the link is idle.
        /// </summary>
        public void SendMessage(byte[] message)
        {
            if (message == null)
            {
                throw new ArgumentNullException(nameof(message));
            }

            _outgoing.Add(message);
        }

        public override void Dispose()
        {
            _disposed = true;
            _outgoing.CompleteAdding();
            _received.CompleteAdding();
            base.Dispose();
        }

        /// <summary>Called with each whole message the program sent, after it was acknowledged.</summary>
        protected virtual void OnMessage(byte[] message)
        {
        }

        protected override void OnConnected()
        {
            lock (_sync)
            {
                _state = PortState.Idle;
                _incoming = null;
            }
        }

        protected override void OnReport(byte[] payload)
        {
            if (!AnswerReports)
            {
                return;
            }

            byte[] completed = null;
            lock (_sync)
            {
                if (payload[0] == Enq && _state != PortState.AwaitingDhspAck && !(_state == PortState.Receiving && _incoming != null))
                {
                    // The program wants to send (if the encoder was waiting for its own ACK, it
                    // gives way and tries again later).
                    var yielded = _state == PortState.AwaitingAck;
                    _state = PortState.Receiving;
                    _incoming = null;
                    SendReport(new[] { Ack });
                    if (yielded)
                    {
                        _stageSignal.Set();
                    }

                    return;
                }

                switch (_state)
                {
                    case PortState.AwaitingAck:
                        if (payload[0] == Ack)
                        {
                            _state = PortState.AwaitingDhspAck;
                            _stageSignal.Set();
                        }

                        return;

                    case PortState.AwaitingDhspAck:
                        if (IsDhspAck(payload))
                        {
                            _state = PortState.Idle;
                            _stageSignal.Set();
                        }

                        return;

                    case PortState.Receiving:
                        if (_incoming == null)
                        {
                            _incoming = new MemoryStream();
                            _incomingLength = IsSync(payload) ? BitConverter.ToInt32(payload, 4) : payload.Length;
                            if (_incomingLength <= 0)
                            {
                                _incomingLength = payload.Length;
                            }
                        }

                        var take = Math.Min(payload.Length, _incomingLength - (int)_incoming.Length);
                        _incoming.Write(payload, 0, take);
                        if (_incoming.Length >= _incomingLength)
                        {
                            completed = _incoming.ToArray();
                            _incoming = null;
                            _state = PortState.Idle;
                            SendReport(DhspAck);
                        }

                        break;

                    default:
                        // Idle: anything but ENQ is not for the encoder.
                        return;
                }
            }

            if (completed != null)
            {
                ReceivedMessages.Enqueue(completed);
                if (!_received.IsAddingCompleted)
                {
                    _received.Add(completed);
                }
            }
        }

        private void ReceiveLoop()
        {
            try
            {
                foreach (var message in _received.GetConsumingEnumerable())
                {
                    try
                    {
                        OnMessage(message);
                    }
                    catch (Exception ex)
                    {
                        Console.Error.WriteLine("[stand-in encoder] answering a message failed: " + ex);
                    }
                }
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private void SendLoop()
        {
            try
            {
                foreach (var message in _outgoing.GetConsumingEnumerable())
                {
                    for (var attempt = 0; attempt < 40 && !_disposed; attempt++)
                    {
                        if (TrySend(message))
                        {
                            break;
                        }

                        Thread.Sleep(250);
                    }
                }
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private bool TrySend(byte[] message)
        {
            // Wait for a connected, idle link.
            var waited = 0;
            while (true)
            {
                lock (_sync)
                {
                    if (_state == PortState.Idle && IsConnected && AnswerReports)
                    {
                        _state = PortState.AwaitingAck;
                        _stageSignal.Reset();
                        break;
                    }
                }

                if (_disposed || waited > 30000)
                {
                    return false;
                }

                Thread.Sleep(20);
                waited += 20;
            }

            try
            {
                SendReport(new[] { Enq });
                if (!WaitForState(PortState.AwaitingDhspAck, 1000))
                {
                    return false; // no ACK, or the program took the link first
                }

                for (var offset = 0; offset < message.Length; offset += PayloadLength)
                {
                    var piece = new byte[PayloadLength];
                    Array.Copy(message, offset, piece, 0, Math.Min(PayloadLength, message.Length - offset));
                    SendReport(piece);
                }

                return WaitForState(PortState.Idle, 4000, PortState.AwaitingDhspAck);
            }
            catch (IOException)
            {
                lock (_sync)
                {
                    _state = PortState.Idle;
                }

                return false;
            }
        }

        /// <summary>
        /// Waits until the port reaches the wanted state. On timeout a port still in the state it
        /// was waiting in (or in 'stuck') goes back to idle.
        /// </summary>
        private bool WaitForState(PortState wanted, int timeoutMs, PortState? stuck = null)
        {
            var deadline = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (true)
            {
                lock (_sync)
                {
                    if (_state == wanted)
                    {
                        return true;
                    }

                    var waiting = stuck ?? PortState.AwaitingAck;
                    if (_state != waiting)
                    {
                        return false;
                    }

                    if (DateTime.UtcNow >= deadline)
                    {
                        _state = PortState.Idle;
                        return false;
                    }
                }

                _stageSignal.WaitOne(50);
            }
        }

        private static bool IsSync(byte[] payload)
        {
            return payload.Length >= 8 && payload[0] == 0xA1 && payload[1] == 0xB2 && payload[2] == 0xC3 && payload[3] == 0xD4;
        }

        private static bool IsDhspAck(byte[] payload)
        {
            return payload.Length >= 4 && payload[0] == DhspAck[0] && payload[1] == DhspAck[1] && payload[2] == DhspAck[2] && payload[3] == DhspAck[3];
        }
    }
}
