// Stand-in (stubs/Symelor.Stubs.Hid): a plain stand-in USB HID device.
using Microsoft.Win32.SafeHandles;
using System;
using System.IO;
using System.Threading;

namespace Symelor.Stubs.Hid
{
    /// <summary>
    /// A plain stand-in for one USB HID device: the identity the HID enumeration reports (vendor
    /// and product IDs, serial number, product name, report lengths) and, once the program opens
    /// it for reading and writing, a link that carries its reports. Each open gets a fresh link
    /// and ends the one before it, as a re-plugged device would. Derived classes answer the
    /// reports in OnReport.
    /// </summary>
    public abstract class StandInHidDevice : IDisposable
    {
        private readonly object _linkLock = new object();
        private PseudoTerminalLink _link;

        protected StandInHidDevice(ushort vendorId, ushort productId, string serialNumber, string productString,
            ushort versionNumber = 0x0100, ushort reportLength = 33)
        {
            VendorId = vendorId;
            ProductId = productId;
            SerialNumber = serialNumber ?? string.Empty;
            ProductString = productString ?? string.Empty;
            VersionNumber = versionNumber;
            InputReportByteLength = reportLength;
            OutputReportByteLength = reportLength;
            // Shaped like a Windows HID interface path; it is only ever handed back to CreateFile.
            DevicePath = string.Format(@"\\?\hid#vid_{0:x4}&pid_{1:x4}#standin&{2}#{{{3}}}",
                vendorId, productId, string.IsNullOrEmpty(SerialNumber) ? Guid.NewGuid().ToString("N") : SerialNumber,
                StandInHidEntryPoints.HidClassGuid.ToString());
        }

        public ushort VendorId { get; }
        public ushort ProductId { get; }
        public ushort VersionNumber { get; }
        public string SerialNumber { get; }
        public string ProductString { get; }
        public ushort InputReportByteLength { get; }
        public ushort OutputReportByteLength { get; }
        public string DevicePath { get; }

        /// <summary>How many times the program has opened the device for reading and writing.</summary>
        public int ConnectionCount { get; private set; }

        public bool IsConnected
        {
            get
            {
                lock (_linkLock)
                {
                    return _link != null && !_link.IsClosed;
                }
            }
        }

        /// <summary>
        /// Opens a new link for the program and starts reading its reports. Called from the
        /// stand-in CreateFile.
        /// </summary>
        internal SafeFileHandle Connect()
        {
            PseudoTerminalLink previous;
            PseudoTerminalLink link;
            lock (_linkLock)
            {
                previous = _link;
                link = new PseudoTerminalLink();
                _link = link;
                ConnectionCount++;
            }

            previous?.Close();

            var reader = new Thread(() => ReadLoop(link)) { IsBackground = true, Name = "StandInHid " + ProductString };
            reader.Start();
            OnConnected();
            return link.MasterHandle;
        }

        /// <summary>Ends the current link; a read the program has pending fails with an I/O error.</summary>
        public void Disconnect()
        {
            PseudoTerminalLink link;
            lock (_linkLock)
            {
                link = _link;
                _link = null;
            }

            link?.Close();
        }

        /// <summary>
        /// Sends a report of OutputReportByteLength bytes to the program: byte 0 is the report ID
        /// (0), then the payload, cut or padded with zeros.
        /// </summary>
        public void SendReport(byte[] payload)
        {
            var report = new byte[InputReportByteLength];
            if (payload != null)
            {
                Array.Copy(payload, 0, report, 1, Math.Min(payload.Length, report.Length - 1));
            }

            PseudoTerminalLink link;
            lock (_linkLock)
            {
                link = _link;
            }

            if (link == null)
            {
                throw new IOException("Stand-in HID device " + ProductString + " is not connected.");
            }

            link.WriteReport(report);
        }

        public virtual void Dispose()
        {
            StandInHidBus.Detach(this);
            Disconnect();
        }

        /// <summary>
        /// Called with each report the program writes, payload only (the report ID byte removed),
        /// on the device's reading thread.
        /// </summary>
        protected abstract void OnReport(byte[] payload);

        protected virtual void OnConnected()
        {
        }

        protected virtual void OnDisconnected()
        {
        }

        private void ReadLoop(PseudoTerminalLink link)
        {
            try
            {
                while (true)
                {
                    var report = link.ReadReport(OutputReportByteLength, -1);
                    if (report == null)
                    {
                        continue;
                    }

                    var payload = new byte[report.Length - 1];
                    Array.Copy(report, 1, payload, 0, payload.Length);
                    try
                    {
                        OnReport(payload);
                    }
                    catch (Exception ex)
                    {
                        Console.Error.WriteLine("[stand-in HID] " + ProductString + ": " + ex.Message);
                    }
                }
            }
            catch (EndOfStreamException)
            {
            }
            finally
            {
                lock (_linkLock)
                {
                    if (ReferenceEquals(_link, link))
                    {
                        _link = null;
                    }
                }

                OnDisconnected();
            }
        }
    }
}
