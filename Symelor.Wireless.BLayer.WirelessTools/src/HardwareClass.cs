/*
 * Enumerations for lock device kinds, hub kinds, hub and device status, and hub RF state. Each
 * member pairs an explicit numeric value with a StringValue display text. A small interface lets
 * an implementer report a 16-bit hub identification.
 */
using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Every member has an explicit value, so reordering or inserting members does not change the
    /// numbers already stored or serialized.
    /// </summary>
    [Serializable()]
    public enum DeviceTypes
    {
        [StringValue("None")] None = 0,
        [StringValue("MT lock")] MT = 1,
        [StringValue("RT lock")] RT = 2,
        [StringValue("MT4 lock")] MT4 = 3,
        [StringValue("Confidant lock")] Confidant = 4,
        /// <summary>
        /// The Norravio variants are the base models plus 10, so MT is 1 and NORRAVIO_MT is 11.
        /// </summary>
        [StringValue("Norravio MT lock")] NORRAVIO_MT = 11,
        [StringValue("Norravio RT lock")] NORRAVIO_RT = 12,
        [StringValue("Norravio MT4 lock")] NORRAVIO_MT4 = 13,
        [StringValue("Norravio Confidant lock")] NORRAVIO_Confidant = 14
    }

    [Serializable()]
    public enum HubTypes
    {
        [StringValue("Norravio")] NORRAVIO = 0,
        [StringValue("renrara Hub")] SYMELOR_Zigbee = 1,
        [StringValue("External")] External = 2,
        [StringValue("MFC")] MFC = 3
    }

    [Serializable()]
    public enum HubDeviceStatus
    {

        [StringValue("Online")] Online = 0,
        [StringValue("Offline")] Offline = 1,
        [StringValue("Commissioning Pendinig")] CommissioningPending = 2,
        [StringValue("Unknown")] Unknown = 3,
        [StringValue("Hub not registered")] HubNotRegistered = 4

    }

     [Serializable()]
    public enum HubRFStatus
    {
        [StringValue("RF Off")] RF_OFF = 0,
        [StringValue("RF ON")] RF_ON = 1,
        [StringValue("Permit Join")] Permit_Join =2
    }

    /// <summary>
    /// HubIdentification returns a UInt16, the same width as the hubID field in MHAL_HEADER.
    /// </summary>
    public interface IDHSP
    {
        UInt16 HubIdentification();
    }
}
