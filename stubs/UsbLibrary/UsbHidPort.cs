// Stand-in for UsbLibrary (UsbHidPort): finds the USB HID device by vendor and product id, raises
// OnDataRecieved for each report it reads and sends reports to it. Hands on to HidSharp.
using System;
using System.Linq;
using System.Threading;
using HidSharp;

namespace UsbLibrary
{
    public class DataRecievedEventArgs : EventArgs
    {
        public DataRecievedEventArgs(byte[] data) { this.data = data; }
        public readonly byte[] data;
    }

    public delegate void DataRecievedEventHandler(object sender, DataRecievedEventArgs args);

    /// <summary>The opened device.</summary>
    public class SpecifiedDevice : IDisposable
    {
        readonly HidStream stream;
        internal SpecifiedDevice(HidDevice device, HidStream stream)
        {
            this.stream = stream;
            try { sSerialNumber = device.GetSerialNumber(); } catch (Exception) { sSerialNumber = device.DevicePath; }
            OutputReportLength = device.GetMaxOutputReportLength();
        }

        public string sSerialNumber { get; }
        public int OutputReportLength { get; }

        /// <summary>Writes the data as one output report (padded to the report length).</summary>
        public void SendData(byte[] data)
        {
            var report = new byte[Math.Max(OutputReportLength, data.Length)];
            Array.Copy(data, report, data.Length);
            stream.Write(report);
        }

        internal int Read(byte[] buffer) => stream.Read(buffer);
        public void Dispose() => stream.Dispose();
    }

    public class UsbHidPort : IDisposable
    {
        Thread reader;
        volatile bool reading;

        public int VendorId { get; set; }
        public int ProductId { get; set; }
        public SpecifiedDevice SpecifiedDevice { get; private set; }
        public event DataRecievedEventHandler OnDataRecieved;

        /// <summary>Opens the first device with VendorId/ProductId; tells whether one is present and its serial number.</summary>
        public void CheckDevicePresent(ref bool deviceConnected, ref string serialNumber)
        {
            deviceConnected = false;
            var device = DeviceList.Local.GetHidDevices(VendorId, ProductId).FirstOrDefault();
            if (device == null || !device.TryOpen(out HidStream stream)) return;
            stream.ReadTimeout = Timeout.Infinite;
            SpecifiedDevice = new SpecifiedDevice(device, stream);
            serialNumber = SpecifiedDevice.sSerialNumber;
            deviceConnected = true;
            StartReading(device.GetMaxInputReportLength());
        }

        void StartReading(int reportLength)
        {
            reading = true;
            reader = new Thread(() =>
            {
                var buffer = new byte[Math.Max(reportLength, 1)];
                while (reading)
                {
                    int n;
                    try { n = SpecifiedDevice.Read(buffer); } catch (Exception) { break; }
                    if (n > 0) OnDataRecieved?.Invoke(this, new DataRecievedEventArgs(buffer.Take(n).ToArray()));
                }
            }) { IsBackground = true };
            reader.Start();
        }

        /// <summary>Stops listening to the device.</summary>
        public void UnregisterHandle()
        {
            reading = false;
            SpecifiedDevice?.Dispose();
            SpecifiedDevice = null;
        }

        public void Dispose() => UnregisterHandle();
    }
}
