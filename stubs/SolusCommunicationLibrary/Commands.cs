// Stand-in for SolusCommunicationLibrary: the KC panel commands that Valvivio's Comms class builds and
// serializes into server packages. The panels' own wire format is not known here; a command
// serializes plainly as its command type (2 bytes, little-endian), the panel's MAC address (text), then its fields in
// declaration order (numbers little-endian, text as a length byte and ASCII).
using System;
using System.IO;
using System.Text;

namespace SolusCommunicationLibrary.Enums
{
    /// <summary>Reader card formats a KC panel accepts (a bit set, stored in the panel's ReaderJumpers).</summary>
    [Flags]
    public enum WeigandFormats : uint { }
}

namespace SolusCommunicationLibrary.Commands
{
    public abstract class Command
    {
        protected Command(int commandType) { CommandType = commandType; }

        /// <summary>The package type the command travels under.</summary>
        public int CommandType { get; }

        /// <summary>The MAC address of the panel the command is for.</summary>
        public string DeviceMacAddress { get; set; }

        public byte[] Serialize()
        {
            using (var ms = new MemoryStream())
            using (var w = new BinaryWriter(ms, Encoding.ASCII))
            {
                w.Write((ushort)CommandType);
                WriteText(w, DeviceMacAddress);
                WriteFields(w);
                w.Flush();
                return ms.ToArray();
            }
        }

        protected abstract void WriteFields(BinaryWriter w);

        protected static void WriteText(BinaryWriter w, string text)
        {
            var bytes = Encoding.ASCII.GetBytes(text ?? "");
            w.Write((byte)Math.Min(bytes.Length, 255));
            w.Write(bytes, 0, Math.Min(bytes.Length, 255));
        }
    }

    /// <summary>A KC panel's configuration: name, power failure and output settings, supervision, reader format and anti-passback.</summary>
    public class SetPanelConfig : Command
    {
        public SetPanelConfig() : base(0x4001) { }

        public string Name { get; set; }
        public byte PowerFailureDelay { get; set; }
        public byte PowerFailureOutput { get; set; }
        public byte InvalidCredentialOutput { get; set; }
        public byte KeypadDuressOutput { get; set; }
        public byte SupervisonMode { get; set; }
        public uint ReaderFormat { get; set; }
        public byte AntiPassbackMode { get; set; }
        public short AntiPassbackExecutiveGroupBegin { get; set; }
        public short AntiPassbackExecutiveGroupEnd { get; set; }
        public byte AntiPassbackTimed { get; set; }

        protected override void WriteFields(BinaryWriter w)
        {
            WriteText(w, Name);
            w.Write(PowerFailureDelay); w.Write(PowerFailureOutput); w.Write(InvalidCredentialOutput); w.Write(KeypadDuressOutput);
            w.Write(SupervisonMode); w.Write(ReaderFormat); w.Write(AntiPassbackMode);
            w.Write(AntiPassbackExecutiveGroupBegin); w.Write(AntiPassbackExecutiveGroupEnd); w.Write(AntiPassbackTimed);
        }
    }

    /// <summary>Asks a KC panel for the status of its doors.</summary>
    public class DoorStatus : Command
    {
        public DoorStatus() : base(0x4002) { }
        protected override void WriteFields(BinaryWriter w) { }
    }
}
