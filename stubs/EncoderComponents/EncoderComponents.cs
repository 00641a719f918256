// Stand-in for the MSR206 magnetic-stripe encoder library (outside code that can't be had):
// only the members Aurora's MagneticCardEncodingVM calls. It is a plain "no encoder attached"
// device: Open fails, so no write or erase is ever armed and CardSwiped is never raised.
// The port settings are kept for the running session.
using System;
using System.IO.Ports;

namespace EncoderComponents
{
    public delegate void CardSwipedEventHandler(object sender);

    public class EncoderMSR206
    {
        public event CardSwipedEventHandler CardSwiped;

        public static EncoderMSR206 Init() { return new EncoderMSR206(); }

        public string PortName { get; set; }
        public string Track1 { get; set; } = "";
        public string Track2 { get; set; } = "";
        public string Track3 { get; set; } = "";
        // The writer's last status byte (0x30 is success); 0 until a card is swiped.
        public int Status { get; private set; }

        public void Open()
        {
            throw new InvalidOperationException("No MSR206 encoder is attached on " + PortName + ".");
        }

        public void Close() { }

        public void Reset()
        {
            Status = 0;
        }

        public void WriteRaw() { NotOpen(); }

        public void EraseTrack(int track) { NotOpen(); }

        private static void NotOpen()
        {
            throw new InvalidOperationException("The MSR206 encoder is not open.");
        }

        protected void OnCardSwiped() { CardSwiped?.Invoke(this); }
    }

    public class EncoderConfiguration
    {
        public enum Coercivities { lo, hi }

        private static string s_comPort = "COM1";
        private static int s_baudRate = 9600;
        private static int s_dataBits = 8;
        private static Parity s_parity = Parity.None;
        private static Coercivities s_coercivity = Coercivities.hi;

        public string ComPort { get; set; }
        public int BaudRate { get; set; }
        public int DataBits { get; set; }
        public Parity Parity { get; set; }
        public Coercivities Coercivity { get; set; }

        public void RetrieveSettings()
        {
            ComPort = s_comPort; BaudRate = s_baudRate; DataBits = s_dataBits; Parity = s_parity; Coercivity = s_coercivity;
        }

        public void SaveSettings()
        {
            s_comPort = ComPort; s_baudRate = BaudRate; s_dataBits = DataBits; s_parity = Parity; s_coercivity = Coercivity;
        }
    }
}
