// Stand-in (stubs/Symelor.Stubs.StandInEncoder): the HID entry-point replacement with the stand-in encoder plugged in.
using System;
using System.Collections.Generic;
using System.Configuration;
using Symelor.Stubs.Hid;

namespace Symelor.Stubs.StandInEncoder
{
    /// <summary>
    /// The HID entry-point replacement with a stand-in encoder plugged in. A program is pointed
    /// at it by one appSetting, without a change to its code:
    ///   &lt;add key="usblib.HID.EntryPoints" value="Symelor.Stubs.StandInEncoder.StandInEncoderEntryPoints, Symelor.Stubs.StandInEncoder" /&gt;
    /// The encoder is set up from the appSettings StandInEncoder.Serial (its USB serial number,
    /// which the service uses as MAC address), StandInEncoder.Card, .Uid, .Type, .Answer,
    /// .Removal and StandInEncoder.ControlFile (see StandInDhspEncoder).
    /// </summary>
    public class StandInEncoderEntryPoints : StandInHidEntryPoints
    {
        private static readonly object PlugLock = new object();
        private static System.Threading.Timer _controlFilePoll;

        public StandInEncoderEntryPoints()
        {
            lock (PlugLock)
            {
                if (Encoder == null)
                {
                    Encoder = CreateFromSettings();
                    StandInHidBus.Attach(Encoder);
                    _controlFilePoll = new System.Threading.Timer(_ => Encoder.ApplyControlFile(), null, 500, 500);
                }
            }
        }

        /// <summary>The encoder this replacement plugged in (one per process).</summary>
        public static StandInDhspEncoder Encoder { get; private set; }

        private static StandInDhspEncoder CreateFromSettings()
        {
            var app = ConfigurationManager.AppSettings;
            var encoder = new StandInDhspEncoder(app["StandInEncoder.Serial"] ?? "0A1B2C3D4E5F")
            {
                Log = Console.Out,
                ControlFile = app["StandInEncoder.ControlFile"]
            };

            var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (var key in new[] { "Card", "Uid", "Type", "Answer", "Removal" })
            {
                var value = app["StandInEncoder." + key];
                if (!string.IsNullOrEmpty(value))
                {
                    settings[key.ToLowerInvariant()] = value;
                }
            }

            encoder.Apply(settings);
            encoder.ApplyControlFile();
            return encoder;
        }
    }
}
