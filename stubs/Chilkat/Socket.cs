// Stand-in for Chilkat.Socket (the Chilkat socket component, which no registry serves).
// Only the members that the Comms, GalriVex and AuroraIntrusionComms services call; each hands
// on to System.Net.Sockets. No unlock code can be had here, so UnlockComponent refuses.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace Chilkat
{
    public class Socket : IDisposable
    {
        private System.Net.Sockets.Socket _sock;
        private TcpListener _listener;
        private int _received;

        public int MaxReadIdleMs { get; set; }
        public int MaxSendIdleMs { get; set; }
        public string StringCharset { get; set; } = "ansi";
        public string RemoteIpAddress { get; private set; } = "";
        public int RemotePort { get; private set; }

        public bool IsConnected
        {
            get
            {
                if (_sock == null || !_sock.Connected) return false;
                try { return !(_sock.Poll(0, SelectMode.SelectRead) && _sock.Available == 0); }
                catch (Exception) { return false; }
            }
        }

        // Bytes taken in since the count was last set, plus those waiting to be read.
        public int ReceivedCount
        {
            get
            {
                int waiting = 0;
                try { if (_sock != null) waiting = _sock.Available; } catch (Exception) { }
                return _received + waiting;
            }
            set { _received = value; }
        }

        public bool IsUnlocked() { return false; }

        // The component's purchase check stays in force: no key is held here, so it refuses.
        public bool UnlockComponent(string unlockCode) { return false; }

        public bool Connect(string hostname, int port, bool ssl, int maxWaitMs)
        {
            Close(0);
            RemoteIpAddress = hostname;
            RemotePort = port;
            if (ssl) return false;
            var s = new System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            try
            {
                IAsyncResult ar = s.BeginConnect(hostname, port, null, null);
                if (!ar.AsyncWaitHandle.WaitOne(maxWaitMs > 0 ? maxWaitMs : System.Threading.Timeout.Infinite)) { s.Close(); return false; }
                s.EndConnect(ar);
            }
            catch (Exception) { s.Close(); return false; }
            Attach(s);
            return true;
        }

        public bool BindAndListen(int port, int backLog)
        {
            try
            {
                _listener = new TcpListener(IPAddress.Any, port);
                _listener.Start(backLog);
                return true;
            }
            catch (Exception) { _listener = null; return false; }
        }

        public Socket AcceptNextConnection(int maxWaitMs)
        {
            if (_listener == null) return null;
            try
            {
                if (!_listener.Server.Poll(maxWaitMs * 1000, SelectMode.SelectRead)) return null;
                var accepted = new Socket();
                accepted.Attach(_listener.AcceptSocket());
                return accepted;
            }
            catch (Exception) { return null; }
        }

        private void Attach(System.Net.Sockets.Socket s)
        {
            _sock = s;
            _received = 0;
            var ep = s.RemoteEndPoint as IPEndPoint;
            if (ep != null) { RemoteIpAddress = ep.Address.ToString(); RemotePort = ep.Port; }
        }

        public bool SendBytes(byte[] data)
        {
            if (_sock == null) return false;
            try
            {
                _sock.SendTimeout = MaxSendIdleMs;
                _sock.Send(data);
                return true;
            }
            catch (Exception) { return false; }
        }

        public bool SendString(string s)
        {
            return SendBytes(GetEncoding().GetBytes(s ?? ""));
        }

        // Waits up to MaxReadIdleMs for data and returns what has come in (empty if nothing or closed).
        public byte[] ReceiveBytes()
        {
            return Read(int.MaxValue);
        }

        // Returns up to maxByteCount bytes as a string; waits up to MaxReadIdleMs for the first.
        public string ReceiveStringMaxN(int maxByteCount)
        {
            return GetEncoding().GetString(Read(maxByteCount));
        }

        private byte[] Read(int max)
        {
            if (_sock == null) return new byte[0];
            try
            {
                if (_sock.Available == 0 && !_sock.Poll(MaxReadIdleMs > 0 ? MaxReadIdleMs * 1000 : -1, SelectMode.SelectRead))
                    return new byte[0];
                int n = Math.Min(Math.Max(_sock.Available, 1), max);
                var buf = new byte[n];
                int got = _sock.Receive(buf, 0, n, SocketFlags.None);
                if (got == 0) { _sock.Close(); _sock = null; return new byte[0]; }
                _received += got;
                if (got < n) Array.Resize(ref buf, got);
                return buf;
            }
            catch (Exception) { return new byte[0]; }
        }

        private Encoding GetEncoding()
        {
            try
            {
                string cs = StringCharset;
                if (string.IsNullOrEmpty(cs) || cs.Equals("ansi", StringComparison.OrdinalIgnoreCase)) return Encoding.Default;
                return Encoding.GetEncoding(cs);
            }
            catch (ArgumentException) { return Encoding.Default; }
        }

        public bool Close(int maxWaitMs)
        {
            if (_sock != null)
            {
                try { _sock.Close(maxWaitMs / 1000); } catch (Exception) { }
                _sock = null;
            }
            if (_listener != null) { _listener.Stop(); _listener = null; }
            return true;
        }

        public void Dispose() { Close(0); }
    }
}
