using System;
using System.Collections;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Priority of a wireless command, from 1 (lowest) to 255 (emergency).
    /// </summary>
    public enum ePriorityLevel : byte
    {
        ePriority1 = 1,
        ePriority127 = 127,
        ePriority255 = 255
    }

    /// <summary>
    /// A command for doors or a gateway as the client hands it to the wireless command manager.
    /// </summary>
    [Serializable]
    public class CWirelessCommandMessage
    {
        /// <summary>
        /// One door of a command that goes to several doors.
        /// </summary>
        [Serializable]
        public class DoorDeviceGatwayCombo
        {
            public ushort DoorID { get; set; }
            public ushort GatewayID { get; set; }
            public int DeviceID { get; set; }
            public string DoorName { get; set; }
            public bool IsLegacy { get; set; }
        }

        public eWirelessCommandType CommandType { get; set; }
        public ePriorityLevel Priority { get; set; }
        public uint DeviceID { get; set; }
        public eDeviceTypes DeviceType { get; set; }
        public ushort NbOfMinutes { get; set; }
        public ushort GatewayID { get; set; }
        public ushort DoorID { get; set; }
        public bool IsLegacy { get; set; }
        public bool FullProgramming { get; set; }
        public int NbrOfAudits { get; set; }
        public byte ZigbeeChannel { get; set; }

        /// <summary>
        /// The DoorDeviceGatwayCombo entries of a command for several doors.
        /// </summary>
        public ArrayList DoorIDList { get; set; }
    }
}
