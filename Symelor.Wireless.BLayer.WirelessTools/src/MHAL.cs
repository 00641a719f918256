/*
 * Defines the MHAL code tables: two sets of device status bit flags, the handshake result codes,
 * hub classes, hub error codes and firmware types. Each numbered member carries a readable label
 * through the StringValue attribute from the toolbox namespace, so a raw value can be paired with
 * display text. In the two status enums each member is a single bit, so one status word can hold
 * many flags and is tested with bitwise AND. The other enums are plain codes, matched by equality.
 * These are declarations only, with no shared state and no required call order.
 */
using System.Runtime.InteropServices;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region Enumerations

    /// <summary>
    /// Device Status
    /// </summary>
    /// <remarks>
    /// Status bits returned from the (up to) 64-bit status variable.
    /// </remarks>
    public enum eMHAL_DEVICE_STATUS_OBSOLETE : int
    {
        /// <summary>
        /// Each member is one bit, and the trailing comment gives its shift. A status of 0x28 (40 =
        /// 32 + 8) sets bits 5 and 3, which means Deadbolt thrown and Door Open.
        /// </summary>
        [StringValue("Data error")]
        MHAL_DEVSTAT_DATEERR        =(1<<0),    // 0
        [StringValue("Valid Status2")]
        MHAL_DEVSTAT_2VALID         =(1<<1),    // 1
        [StringValue("Door forced")]
        MHAL_DEVSTAT_FORCED         =(1<<2),    // 2
        [StringValue("Door Open")]
        MHAL_DEVSTAT_OPEN           =(1<<3),    // 3
        [StringValue("Lock latched")]
        MHAL_DEVSTAT_LATCHED        =(1<<4),    // 4
        [StringValue("Deadbolt thrown")]
        MHAL_DEVSTAT_DEADBOLT       =(1<<5),    // 5
        [StringValue("Door Ajar")]
        MHAL_DEVSTAT_AJAR           =(1<<6),    // 6
        [StringValue("Low battery")]
        MHAL_DEVSTAT_LOBAT          =(1<<7),    // 7
        /// <summary>
        /// (1&lt;&lt;8)-1 is 255, with bits 0 to 7 set. That covers all eight flags above, so
        /// ANDing a status with it keeps only the defined bits.
        /// </summary>
        [StringValue("Last")]
        MHAL_DEVSTAT_LAST           =((1<<8)-1)
    }


    /// <summary>
    /// <para>Device Status</para>
    /// <remarks>
    /// Status bits returned from the 32-bit status variable.
    /// </remarks>
    /// </summary>
    public enum eMHAL_DEVICE_STATUS32 : uint
    {
        /// <summary>
        /// The members named DEVSTAT take bits 0 to 15 and those named EVENT take bits 16 to 31.
        /// One 32-bit word can therefore report lock state and recent events together, for example
        /// Door Open (0x8) plus Staff Key Used (0x10000000).
        /// </summary>
        [StringValue("Invalid Time/Date")]
        MHAL_DEVSTAT_DATEERR                        = (1<<0),   // 0
        [StringValue("Emergency")]
        MHAL_DEVSTAT_EMERGENCY                      = (1<<1),   // 1
        [StringValue("Door forced")]
        MHAL_DEVSTAT_FORCED                         = (1<<2),   // 2
        [StringValue("Door Open")]
        MHAL_DEVSTAT_OPEN                           = (1<<3),   // 3
        [StringValue("Motor is in latched position")]
        MHAL_DEVSTAT_LATCHED                        = (1<<4),   // 4
        [StringValue("Deadbolt thrown")]
        MHAL_DEVSTAT_DEADBOLT                       = (1<<5),   // 5
        [StringValue("Door Ajar")]
        MHAL_DEVSTAT_AJAR                           = (1<<6),   // 6
        [StringValue("Low battery")]
        MHAL_DEVSTAT_LOBAT                          = (1<<7),   // 7
        /// <summary>
        /// Bits 8, 10 and 11 are separate flags, so more than one ingress type can be set in the
        /// same word.
        /// </summary>
        [StringValue("Guest key was used")]
        MHAL_DEVSTAT_GUEST_INGRESS                  = (1<<8),   // 8
        [StringValue("Key Sequence is New")]
        MHAL_DEVSTAT_NEW_KEY                        = (1<<9),   // 9
        [StringValue("Staff Level Key was used")]
        MHAL_DEVSTAT_STAFF_INGRESS                  = (1<<10),  // 10
        [StringValue("VIP Key was used")]
        MHAL_DEVSTAT_VIP_INGRESS                    = (1<<11),  // 11
        /// <summary>
        /// Bits 12 and 13 are separate flags, so a status word can carry either one or both.
        /// </summary>
        [StringValue("DAJ First Timer was reached")]
        MHAL_DEVSTAT_AJAR_EARLY                     = (1<<12),  // 12
        [StringValue("DAJ First Timer was reached")]
        MHAL_DEVSTAT_AJAR_LATE                      = (1<<13),  // 13
        [StringValue("NOTUSED")]
        MHAL_DEVSTAT_NOTUSED                        = (1<<14),  // 14
        /// <summary>
        /// Bit 15 is the last bit in the device state range. The event flags start at bit 16 on the
        /// next member.
        /// </summary>
        [StringValue("Remote")]
        MHAL_DEVSTAT_REMOTE                         = (1<<15),  // 15
        [StringValue("Unused EVENT")]
        MHAL_EVENT_UNUSED                           = (1<<16),  // 16
        [StringValue("Generic Egress")]
        MHAL_EVENT_GENERIC_EGRESS                   = (1<<17),  // 17
        [StringValue("Generic Door Secured")]
        MHAL_EVENT_GENERIC_DOOR_SECURE              = (1<<18),  // 18
        [StringValue("Generic Door Ajar")]
        MHAL_EVENT_GENERIC_DOOR_AJAR                = (1<<19),  // 19
        /// <summary>
        /// Bits 20 to 23 pair the staff and guest ajar timers, each with an A and a B timer.
        /// </summary>
        [StringValue("Staff Ajar A timer reached")]
        MHAL_EVENT_AJAR_STAFF_TIMER_A               = (1<<20),  // 20
        [StringValue("Staff Ajar B timer reached")]
        MHAL_EVENT_AJAR_STAFF_TIMER_B               = (1<<21),  // 21
        [StringValue("Guest Ajar A timer reached")]
        MHAL_EVENT_AJAR_GUEST_TIMER_A               = (1<<22),  // 22
        [StringValue("Guest Ajar B timer reached")] 
        MHAL_EVENT_AJAR_GUEST_TIMER_B               = (1<<23),  // 23
        /// <summary>
        /// Bits 24 and 25 are separate flags, so the word can carry either one or both.
        /// </summary>
        [StringValue("Deadbolt Activated")]
        MHAL_EVENT_DEADBOLT_ACTIVATED               = (1<<24),  // 24
        [StringValue("Deadbolt Released")]
        MHAL_EVENT_DEADBOLT_RELEASED                = (1<<25),  // 25
        [StringValue("New Guest Key Used")]
        MHAL_EVENT_NEW_GUEST_KEYUSED                = (1<<26),  // 26
        [StringValue("Existing Guest Key Used")]
        MHAL_EVENT_EXISTING_GUEST_KEYUSED           = (1<<27),  // 27
        [StringValue("Staff Key Used")]
        MHAL_EVENT_STAFF_KEYUSED                    = (1<<28),  // 28
        [StringValue("Mechanical Key Override")]
        MHAL_EVENT_MKO_KEYUSED                      = (1<<29),  // 29
        [StringValue("Not Used")]
        MHAL_EVENT_NOT_USED                         = (1<<30),  // 30
        /// <summary>
        /// The shift is written on an unsigned 1 because 1&lt;&lt;31 on an int gives int.MinValue.
        /// That negative constant cannot be converted to this uint enum, while 1u&lt;&lt;31 yields
        /// 0x80000000.
        /// </summary>
        [StringValue("Remote Key was sent")]
        MHAL_EVENT_REMOTE_KEY                       = (1u<<31), // 31

        /// <summary>
        /// (1&lt;&lt;28)-1 is 0x0FFFFFFF, with bits 0 to 27 set. Bits 28 to 31, Staff Key Used
        /// through Remote Key was sent, fall outside this value.
        /// </summary>
        [StringValue("Last")]
        MHAL_DEVSTAT_LAST                           = ((1<<28)-1)
    }

    /// <summary>
    /// <para>Handshake error codes assumed from host TLI (MHAL_ACK<*0>)</para>
    /// </summary>
    public enum eMHAL_HANDSHAKE : int
    {
        /// <summary>
        /// The handshake codes run 0 to 4 with no gaps. Zero means no error, and each value is a
        /// whole code rather than a bit, so compare with equality.
        /// </summary>
        [StringValue("No errors")]
        MHAL_ERROR_NONE               = 0,
        [StringValue("Error decrypting")]
        MHAL_ERROR_DECRYPT            = 1,
        [StringValue("Error on time")]
        MHAL_ERROR_TIME               = 2,
        [StringValue("Error on data")]
        MHAL_ERROR_DATA               = 3,
        /// <summary>
        /// 4 is the highest defined handshake code. A received value above it has no member here.
        /// </summary>
        [StringValue("Error busy")]
        MHAL_ERROR_BUSY               = 4
    }

    /// <remarks>
    /// Initializers carry the classification associated with the 
    /// existing class while AMEX identifiers carry the new
    /// generic hub types.
    /// </remarks>
    public enum eMHAL_HUB_CLASS : int
    {
        /// <summary>Native Messenger hubs</summary>
        [StringValue("Native Messenger hubs")]
        HUB_CLASS_NORRAVIO_RF       ,  // 0   ((NORRAVIO ACT)
        /// <summary>Zigbee Messenger hubs</summary>
        [StringValue("Zigbee Messenger hubs")]
        HUB_CLASS_SYMELOR_ZIGBEE     ,  // 1
        /// <summary>3rd party Hosted hubs</summary>
        [StringValue("3rd party Hosted hubs")]
        HUB_CLASS_C4              ,  // 2
        /// <summary>MFC hubs</summary>
        [StringValue("MFC hubs")]
        HUB_CLASS_MFC             ,  // 3 

        /// <summary>Generic virtual hub</summary>
        [StringValue("Generic virtual hub")]
        HUB_CLASS_VIRTUAL         = 6,

        /// <summary>Inncom hub</summary>
        [StringValue("Inncom hub")]
        HUB_CLASS_VHE_INNCOM      = 7,

        /// <summary>Telkonet hub</summary>
        [StringValue("Telkonet hub")]
        HUB_CLASS_VHE_TELKONET    = 8,

        /// <summary>Interel hub</summary>
        [StringValue("Interel hub")]
        HUB_CLASS_VHE_INTEREL     = 9,

        /// <summary>Crestron hub</summary>
        [StringValue("Crestron hub")]
        HUB_CLASS_VHE_CRESTRON     = 10,


        /// <summary>Undefined last hub</summary>
        [StringValue("Undefined last hub")]
        HUB_CLASS_LAST            //11
    }

    /// <summary>
    /// Hub error codes
    /// </summary>
    public enum eMHAL_HUB_ERROR_CODE : int
    {
        /// <summary>
        /// The RF and transport errors run from 0x82 to 0x8C in steps of one. They are single codes
        /// and not flags.
        /// </summary>
        [StringValue("Out of free packets")]
        ERROR_OUT_OF_FREE_PACKETS           = 0x82,
        [StringValue("Device not assigned")]
        DEVICE_NOT_ASSIGNED                 = 0x83,
        [StringValue("Transmitring full")]
        RF_TRANSMIT_RING_FULL               = 0x84,
        [StringValue("Board not awake")]
        RF_BOARD_NOT_AWAKE                  = 0x85,
        [StringValue("Lock is busy")]
        LOCK_IS_BUSY                        = 0x86,
        [StringValue("Broadcast not supported")]
        BROADCAST_NOT_SUPPORTED             = 0x87,
        [StringValue("can not return key used info.")]
        CANT_RETURN_KEY_USED_INFO           = 0x88,
        [StringValue("Device message has timed out.")]
        DEVICE_MESSAGE_TIMED_OUT            = 0x89,
        [StringValue("RF board is spamming")]
        RF_BOARD_IS_SPAMMING                = 0x8A,
        [StringValue("Filtered illegal message")]
        FILTERED_ILLEGAL_MESSAGE            = 0x8B,
        /// <summary>
        /// 0x8C ends the contiguous low range. The next defined code jumps to 0x1000.
        /// </summary>
        [StringValue("Unable to send TCP Message")]
        ERROR_SENDING_TCP_MESSAGE           = 0x8C,

        /// <summary>
        /// The commissioning codes form their own range, 0x1000 to 0x1002, apart from the RF codes
        /// below 0x100.
        /// </summary>
        [StringValue("Commissioning disabled")]
        COMMISSIONING_DISABLED              = 0x1000,

        [StringValue("Commissioning error")]
        COMMISSIONING_ERROR                 = 0x1001,

        [StringValue("Hub not commissioned")]
        HUB_NOT_COMMISSIONED                = 0x1002,
        /// <summary>
        /// 0xFFFE and 0xFFFF are the two highest 16-bit values. That keeps them above every other
        /// code in this enum.
        /// </summary>
        [StringValue("Unidentified")]
        UNIDENTIFIED                        = 0xFFFE,
        [StringValue("Last")]
        MHAL_1_LAST                         = 0xFFFF
    }

    /// <summary>
    /// <para>General firmware classes for MHAL</para>
    /// </summary>
    public enum eMHAL_MSG_CLASS_FIRMWARE : int
    {
        /// <summary>
        /// The lock firmware types take 1 to 3 and the matching hub types take 4 to 6. Each hub
        /// type is therefore its lock counterpart plus 3, for example LOCK_RF 2 and HUB_RF 5.
        /// </summary>
        [StringValue("MAIN LOCK")]
        MHAL_FW_TYPE_LOCK_MAIN  = 1,
        [StringValue("LOCK RF")]
        MHAL_FW_TYPE_LOCK_RF    = 2,
        [StringValue("Lock EM2 60")]
        MHAL_FW_TYPE_LOCK_EM260 = 3,
        [StringValue("HUB MAIN")]
        MHAL_FW_TYPE_HUB_MAIN   = 4,
        [StringValue("HUB RF")]
        MHAL_FW_TYPE_HUB_RF     = 5,
        [StringValue("Hub EM2 60")]
        MHAL_FW_TYPE_HUB_EM260  = 6,
        /// <summary>
        /// LAST is 128 rather than 7, so the values 7 through 127 have no member in this enum.
        /// </summary>
        [StringValue("LAST")]
        MHAL_FW_TYPE_LAST      = 128
    }


    #endregion
}
