// Stand-in for Comm64.Comm (a serial-port component, which no registry serves).
// Only the members that the Comms and JallaTra parts call; each hands on to System.IO.Ports.
using System;
using System.IO.Ports;

namespace Comm64
{
    public class Comm
    {
        private SerialPort _port;

        // COM port number (1 = COM1); on this platform /dev/ttyS(n-1) when no COMn exists.
        public int CommPort { get; set; } = 1;
        // "baud,parity,databits,stopbits", e.g. "57600,n,8,1".
        public string Settings { get; set; } = "9600,n,8,1";
        public bool NullDisgard { get; set; }
        public short EOFChar { get; set; }

        public bool PortExists
        {
            get { return Array.IndexOf(SerialPort.GetPortNames(), PortName()) >= 0; }
        }

        public bool PortOpen
        {
            get { return _port != null && _port.IsOpen; }
            set
            {
                if (!value)
                {
                    if (_port != null) { _port.Close(); _port = null; }
                    return;
                }
                if (PortOpen) return;
                string[] parts = (Settings ?? "").Split(',');
                if (parts.Length != 4) throw new ArgumentException("Invalid settings: " + Settings);
                var p = new SerialPort(PortName(), int.Parse(parts[0]), ParseParity(parts[1]), int.Parse(parts[2]), ParseStop(parts[3]));
                p.DiscardNull = NullDisgard;
                p.Open();
                _port = p;
            }
        }

        private string PortName()
        {
            string com = "COM" + CommPort;
            string[] names = SerialPort.GetPortNames();
            if (Array.IndexOf(names, com) >= 0 || Environment.OSVersion.Platform != PlatformID.Unix) return com;
            return "/dev/ttyS" + (CommPort - 1);
        }

        private static Parity ParseParity(string p)
        {
            switch (p.Trim().ToLowerInvariant())
            {
                case "e": return Parity.Even;
                case "o": return Parity.Odd;
                case "m": return Parity.Mark;
                case "s": return Parity.Space;
                default: return Parity.None;
            }
        }

        private static StopBits ParseStop(string s)
        {
            switch (s.Trim())
            {
                case "2": return StopBits.Two;
                case "1.5": return StopBits.OnePointFive;
                default: return StopBits.One;
            }
        }

        // Writes the bytes; returns 0 when all were written.
        public int writeBytes(byte[] data)
        {
            if (!PortOpen) throw new InvalidOperationException("Port not open");
            _port.Write(data, 0, data.Length);
            return 0;
        }

        // Returns up to count bytes waiting in the input buffer (all of them when count is 0).
        public byte[] readBytes(int count)
        {
            if (!PortOpen) throw new InvalidOperationException("Port not open");
            int n = _port.BytesToRead;
            if (count > 0 && count < n) n = count;
            var buf = new byte[n];
            int got = n > 0 ? _port.Read(buf, 0, n) : 0;
            if (got < n) Array.Resize(ref buf, got);
            return buf;
        }
    }
}
