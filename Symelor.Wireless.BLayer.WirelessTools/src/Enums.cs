using Symelor.Framework.Toolbox;
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
   

    #region Cloud To BackOffice Message Class/Type

    /*
     * CONFIRMATION:
     * |OP_CODE(2) | Source (4)| Destination(4)| payload length(2)|
     * 
     * LOCK STATUS:
     * |OP_CODE(2) | Source (4)| Destination(4)| payload length(2)|LOCK_STATUS(1)|LOCK_STATE(1)| BATT_PERCENTAGE(1) | 
     * LOCK_GROUND_TIME(1)| LAST_EVENT(1)| INVALID_PIN_COND(1)| LOCK_CONDITION(1)|
     * 
     * TIME:
     * |OP_CODE(2) | Source (4)| Destination(4)| payload length(2)| Yr(1) | Month(1) | Day (1) | hr(1) | min(1) | sec(1)|
     * 
     * LOCK ID:
     * |OP_CODE(2) | Source (4)| Destination(4)| payload length(2)|LOCKLOCK_TYPE(1)| LOCK_REVISION_LEN(1) | LOCK_REVISION_NO(5) | 
     * VOLTAGE_CODE(1) | CAL_DATA_LEN(1) | CAL_DATA(23) |
     * 
     * LOCK CHARGETABLE EVENT
     * |OP_CODE(2) | Source (4)| Destination(4)| payload length(2)|EVENT_TYPE(2)| EVENT_ABBREVATION(2) | YEAR(1) | 
     * MONTH(1)| DAY(1) | HOUR(1) | MINUTE(1) | SECOND(1) | LOCK_EVENT_DATA(27) |
     */
    public enum eMHAL_MSG_TYPE
    {
        /// <summary>
        /// This message is sent from the Cloud to the hub and to the OSL to get the current state of the Lock. 
        /// When the hub receives this message it will contact the specified lock and request the lock status. 
        /// The hub will return the current lock status, state, battery level, lock ground, last entry, invalid key 
        /// entry and lock condition in a Lock Status message that is sent to the Cloud and to the OSL. When the lock 
        /// receives this message it will contact the specified hub and request the lock status. 
        /// If the lock is not able to respond to the comm request at that time it will respond with a Confirmation message
        /// and then send the Lock Status message when the request can be serviced.
        /// </summary>
        [StringValueAttribute("Interogate lock")]
        MHAL_MSG_CLASS_INTERROGATE = 0x0002,
        /// <summary>
        /// This message is sent from the Cloud to the hub or to the OSL. The message contains key data which is passed 
        /// through the network to the lock specified in the destination. The lock will either return a confirmation or a 
        /// Lock Status message to the hub which should result in confirmation sent to the Cloud or to the OSL that the 
        /// Lock has received the message. If another hub sends the encrypted PIN to the lock first with key validation
        ///  TRUE the receiving lock will send a Lock Chargeable Event of Reset to the Cloud or OSL.
        /// </summary>
        [StringValueAttribute("Update key")]
        MHAL_MSG_CLASS_KEY_UPDATE = 0x0006,
        /// <summary>
        /// This message is sent by the OSL with the last four bytes of the encrypted ePIN. This will tell the lock to shut 
        /// down communications so no further messages are sent to this key. When the key is verified the OSL will send a 
        /// Key Used message to the specified lock. When the lock receives the Key Used message it will delete all keys, 
        /// stop communications, and enter low power mode.
        /// </summary>
        [StringValueAttribute("Key used")]
        MHAL_MSG_CLASS_KEY_USED = 0x0009,
        /// <summary>
        /// This message is sent when a device is removed. The checksum is a USHORT value that is calculated based on the 
        /// advanced checksum method. This message does not have a reply it is one way.
        /// </summary>
        [StringValueAttribute("Delete device")]
        MHAL_MSG_CLASS_DEVICE_DEL = 0x0080,
        /// <summary>
        /// This message is sent when the device is originally installed and when the EUI64 address is changed. 
        /// This is sent only to the Hub and not to the network as a whole. The checksum is calculated based on the message 
        /// parameter bytes (source, destination, length, OPCODE and Payload.
        /// </summary>
        [StringValueAttribute("Device info")]
        MHAL_MSG_CLASS_DEVICE_ASSIGN = 0x0081,
        /// <summary>
        /// This message is sent generally when the hub or any associated device that the hub services comes online. 
        /// This message is not sent to Test Server 1 or 2 unless we are using the Test Servers in place of a Cloud.
        /// </summary>
        [StringValueAttribute("Device Status")]
        MHAL_MSG_CLASS_DEVICE_STATUS = 0x0082,
        /// <summary>
        /// This message is sent to place the entire network in join mode. If the hub has been running 
        /// for a while then all of its RF is turned off. This mode is designed to allow joining of the hub and its 
        /// child devices with a POSSIBLE security liability. For this reason the entire hub is in this mode not any 
        /// specific node. The hub interval shall be set to 15 seconds if the timeout is equal to zero.
        /// </summary>
        [StringValueAttribute("Join Mode OFF")]
        MHAL_MSG_CLASS_RF_OFF = 0x0083,
        /// <summary>
        /// This message is sent to take the entire network out of join mode. If the hub has been running for a while 
        /// then all of its RF is back on. The hub interval of 15 seconds becomes effective again.
        /// </summary>
        [StringValueAttribute("Join Mode ON")]
        MHAL_MSG_CLASS_RF_ON = 0x0084,
        /// <summary>
        /// This command causes a hub to reset its controlling CPU and its associated application
        /// </summary>
        [StringValueAttribute("Hub Reset")]
        MHAL_MSG_CLASS_HUB_RESET = 0x0085,
        /// <summary>
        /// This is an internal Cloud message
        /// </summary>
        [StringValueAttribute("Hub Error")]
        MHAL_MSG_CLASS_HUB_ERR = 0x0086,
        /// <summary>
        /// OP_CODE :  0x0087, Payload Size :  0x0008, Denotes "Date Time
        /// </summary>
        [StringValueAttribute("Date time")]
        MHAL_MSG_CLASS_DATE_TIME = 0x0087,
        /// <summary>
        /// OP_CODE :  0x0088, Payload Size :  0x000E, Denotes "Hub Start"
        /// </summary>
        [StringValueAttribute("Hub Start")]
        MHAL_MSG_CLASS_HUB_START = 0x0088,
        /// <summary>
        /// OP_CODE :  0x008B, Payload Size :  0x0002, 
        /// </summary>
        [StringValueAttribute("Verify device")]
        MHAL_MSG_CLASS_DEVICE_VERIFY = 0x008B,
        /// <summary>
        /// This command is Internal Define for Debug Performance. OP_CODE :  0x008C,
        /// </summary>
        [StringValueAttribute("Event Message")]
        MHAL_MSG_CLASS_EVENT = 0x008C,
        /// <summary>
        /// OP_CODE :  0x0090, Payload Size :  0x0002 + 0x0024
        /// </summary>
        [StringValueAttribute("Comission hub")]
        MHAL_MSG_CLASS_COMISSION_HUB = 0x0090, 
        /// <summary>
        /// OP_CODE :  0x0091, Payload Size :  0x0003 + 0x000C
        /// </summary>
        [StringValueAttribute("Set lock time")]
        MHAL_MSG_CLASS_SETLOCK_TIME = 0x0091, 
        /// <summary>
        /// OP_CODE :  0x0092, Payload Size :  0x0064
        /// </summary>
        [StringValueAttribute("Firmware update")]
        MHAL_MSG_CLASS_FIRMWARE = 0x0092, 

        /// <summary>
        /// The label is the member name's stem rather than readable text, so any display or lookup
        /// that goes through the label shows this raw token; keep it unique if labels are matched
        /// back to members.
        /// </summary>
        [StringValueAttribute("MHAL_MSG_CLASS_META")]
        MHAL_MSG_CLASS_META_ATTRIBUTS = 0x0200,
        /// <summary>
        /// This command is a general ACK that some part of a message has been received. It is designed so 
        /// subsequent parts of a complex RF interraction can be dealt with individually at the end point 
        /// end and still have a response returned. OP_CODE :  0x1000, Payload Size :  0x000C.
        /// </summary>
        [StringValueAttribute("Endpoint ACK")]
        MHAL_MSG_CLASS_ENDPOINT_ACK = 0x1000, 


        /// <summary>
        /// Denotes <Firmware status>, This command requests the status of a lock firmware upload.. OP_CODE :  0x1001, Payload Size :  0x000E.
        /// </summary>
        [StringValueAttribute("Firmware status")]
        MHAL_MSG_CLASS_FIRMWARE_STATUS = 0x1001, 
        /// <summary>
        /// Denotes <Extended Firmware status>, This command requests the extended status of a lock firmware upload. OP_CODE :  0x1002, Payload Size :  0x000E.
        /// </summary>
        [StringValueAttribute("Extended Firmware status")]
        MHAL_MSG_CLASS_FIRMWARE_XSTATUS = 0x1002, 
        /// <summary>
        /// This command requests the digital RSSI and transmit power level of all the nodes reachable by a given hub. 
        /// The Hub will respond with an MHAL_MSG_CLASS_FIRMWARE_XSTATUS message. This command is designed to be sent
        /// to all nodes in a network since for many tests a Hub is sufficient for this task. However, by sending this 
        /// command to a lock, a specific lock can be to the network discussion. OP_CODE :  0x1003, Payload Size :  0x000C.
        /// </summary>
        [StringValueAttribute("Get lock stats")]
        MHAL_MSG_CLASS_GET_LOCK_STATS = 0x1003, 
        /// <summary>
        /// OP_CODE :  0x1004, Payload Size :  0x0002. 
        /// </summary>
        [StringValueAttribute("Lock signal weak")]
        MHAL_MSG_CLASS_LOCK_SIGNAL_WEAK = 0x1004, 
        /// <summary>
        /// OP_CODE :  0x1005, Payload Size :  0x0002. 
        /// </summary>
        [StringValueAttribute("Lock signal OK")]
        MHAL_MSG_CLASS_LOCK_SIGNAL_OK = 0x1005, 
        /// <summary>
        /// OP_CODE :  0x2000, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Lock transaction pending")]
        MHAL_MSG_CLASS_INTERNAL_LOCK_TRANS_PENDING = 0x2000,
        /// <summary>
        /// Commissioning request. OP_CODE :  0x2001, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Hub commissionning requested")]
        MHAL_MSG_CLASS_INTERNAL_COMMISSIONING_REQUESTED = 0x2001, 
        /// <summary>
        /// This command indicates that the Hub is online and in the database. OP_CODE :  0x2002, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Hub status - ONLINE")]
        MHAL_MSG_CLASS_INTERNAL_HUB_ONLINE = 0x2002,  
        /// <summary>
        /// This command indicates that the Hub is OffLine. OP_CODE :  0x2003, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Hub status - OFFLINE")]
        MHAL_MSG_CLASS_INTERNAL_HUB_OFFLINE = 0x2003, 
        /// <summary>
        /// This command indicates that the Hub is UNKNOWN. OP_CODE :  0x2004, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Hub status - UNKNOWN")]
        MHAL_MSG_CLASS_INTERNAL_HUB_UNKNOWN = 0x2004, 
        /// <summary>
        /// This command indicates that the Hub has it's RF state ON. OP_CODE :  0x2005, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Hub RF status - ON")]
        MHAL_MSG_CLASS_INTERNAL_HUB_RF_ON = 0x2005, 
        /// <summary>
        /// This command indicates that the Hub has it's RF state OFF. OP_CODE :  0x2006, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Hub RF status - OFF")]
        MHAL_MSG_CLASS_INTERNAL_HUB_RF_OFF = 0x2006, 
        /// <summary>
        /// This command indicates that the Hub has been added in our database. OP_CODE :  0x2007, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Hub status - HUB ADDED")]
        MHAL_MSG_CLASS_INTERNAL_HUB_ADDED = 0x2007,
        /// <summary>
        /// At regular intervals the hub writes the number of times 
        /// the network has been reset and the system manager writes me
        /// </summary>
        [StringValueAttribute("Destroy network")]
        MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK = 0x2008, 
        /// <summary>
        /// See MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK
        /// </summary>
        [StringValueAttribute("Destroy network ack")]
        MHAL_MSG_CLASS_INTERNAL_DESTROY_HUB_NETWORK_ACK = 0x2009,
        /// <summary>
        /// When we get this we put the hub back into the state it would be
        /// after computational all ow... this is, commissined, but not yet
        /// assigned. OP_CODE :  0x200A, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Request- UnJOIN Device(s)")]
        MHAL_MSG_CLASS_INTERNAL_UN_JOIN = 0x200A, 
        /// <summary>
        /// See MHAL_MSG_CLASS_INTERNAL_UN_JOIN. OP_CODE :  0x200B, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Request- UnJOIN Device(s) ACK")]
        MHAL_MSG_CLASS_INTERNAL_UN_JOIN_ACK = 0x200B,
        /// <summary>
        /// The Hub will process these the same way we process Undeliverables of 
        /// this type from the wireless transmitter. These get processed for audit 
        /// entry purposes.Undelivered Message :The lock can not open
        /// </summary>
        [StringValueAttribute("Request - Undelivered message")]
        MHAL_MSG_CLASS_INTERNAL_UNDELIVERED_MESSAGE = 0x200C,
        /// <summary>
        /// This command indicates that the Hub is requesting its existing IP address from the back-end.
        /// OP_CODE :  0x200D, Payload Size :  0x0008.
        /// </summary>
        [StringValueAttribute("Request - Renew existing HUB - IP Address ")]
        MHAL_MSG_CLASS_INTERNAL_RENEW_HUB_IP_MESSAGE = 0x200D,
        /// <summary>
        /// OP_CODE :  0x200E, Payload Size :  0x0008.
        /// </summary>
        [StringValueAttribute("Ping hub")]
        MHAL_MSG_CLASS_INTERNAL_PING_HUB = 0x200E,
        /// <summary>
        /// OP_CODE :  0x200F, Payload Size :  0x0008.
        /// </summary>
        [StringValueAttribute("Get hub info")]
        MHAL_MSG_CLASS_INTERNAL_GET_HUB_INFO = 0x200F,
        /// <summary>
        /// OP_CODE :  0x2010, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Hub status - HUB DELETED")]
        MHAL_MSG_CLASS_INTERNAL_HUB_DELETED = 0x2010,

        //after this all of these messages send to locks or hubs are
        // basically Transaction Controlled; that is to say that they are sent only
        // one time then wait for their associated reply. They will not be sent
        // again or resent if the end user node does not respond

        /// <summary>
        /// The lock will open if the associated guest has already entered.The lock does not enter guest interrogation upon returning and a PAS count is not reset. 
        /// OP_CODE :  0x3001, Payload Size :  0x0002, MAC response
        /// </summary>
        [StringValueAttribute("Cancel card thoughout all doors")]
        MHAL_MSG_CLASS_TRANSCTRL_CANCEL_CARD = 0x3001,
        /// <summary>
        /// OP_CODE :  0x3002, Payload Size :  0x0002, MAC response
        /// </summary>
        [StringValueAttribute("Block Guests")]
        MHAL_MSG_CLASS_TRANSCTRL_BLOCK_GUESTS = 0x3002,
        /// <summary>
        /// OP_CODE :  0x3003, Payload Size :  0x0002, MAC response
        /// </summary>
        [StringValueAttribute("Unblock Guests")]
        MHAL_MSG_CLASS_TRANSCTRL_UNBLOCK_GUESTS = 0x3003,
        /// <summary>
        /// OP_CODE :  0x3004, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Block Staff")]
        MHAL_MSG_CLASS_TRANSCTRL_BLOCK_STAFF = 0x3004,
        /// <summary>
        /// OP_CODE :  0x3005, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Unblock staff")]
        MHAL_MSG_CLASS_TRANSCTRL_UNBLOCK_STAFF = 0x3005,
        /// <summary>
        /// OP_CODE :  0x3006, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Cancel Guests")]
        MHAL_MSG_CLASS_TRANSCTRL_CANCEL_GUESTS = 0x3006,
        /// <summary>
        /// OP_CODE :  0x3007, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Block group of staff")]
        MHAL_MSG_CLASS_TRANSCTRL_BLOCK_GROUP_OF_STAFF = 0x3007,
        /// <summary>
        /// OP_CODE :  0x3008, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Unblock group of staff")]
        MHAL_MSG_CLASS_TRANSCTRL_UNBLOCK_GROUP_OF_STAFF = 0x3008,
        /// <summary>
        /// OP_CODE :  0x3009, Payload Size :  0x0002, MAC response.
        /// </summary>
        [StringValueAttribute("Emergency Lock out on")]
        MHAL_MSG_CLASS_TRANSCTRL_ELO_KEY_ON = 0x3009,
        /// <summary>
        /// OP_CODE :  0x3010, Payload Size :  0x0002, MAC response.
        /// </summary>
        [StringValueAttribute("Emergency Lock out off")]
        MHAL_MSG_CLASS_TRANSCTRL_ELO_KEY_OFF = 0x3010,
        /// <summary>
        /// OP_CODE :  0x3011, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Passage Default - Latch Lock")]
        MHAL_MSG_CLASS_TRANSCTRL_PASSAGE_DEFAULT_LATCH = 0x3011,
        /// <summary>
        /// OP_CODE :  0x3012, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Passage Always - Unlatch Lock")]
        MHAL_MSG_CLASS_TRANSCTRL_PASSAGE_ALWAYS_UNLATCH = 0x3012,
        /// <summary>
        /// OP_CODE :  0x3013, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Room Move")]
        MHAL_MSG_CLASS_TRANSCTRL_ROOM_MOVE = 0x3013,
        /// <summary>
        /// OP_CODE :  0x3014, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Extend Guest Stay")]
        MHAL_MSG_CLASS_TRANSCTRL_EXTEND_GUEST_STAY = 0x3014,
        /// <summary>
        /// OP_CODE :  0x3015, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Interrogation request")]
        MHAL_MSG_CLASS_TRANSCTRL_INTEROGATION_REQUEST = 0x3015,
        /// <summary>
        /// OP_CODE :  0x3016, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Adjust DST")]
        MHAL_MSG_CLASS_TRANSCTRL_ADJUST_DST = 0x3016,
        /// <summary>
        /// OP_CODE :  0x3017, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Adjust lock time")]
        MHAL_MSG_CLASS_TRANSCTRL_ADJUST_LOCK_TIME = 0x3017,
        /// <summary>
        /// OP_CODE :  0x3018, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Request firmware version")]
        MHAL_MSG_CLASS_TRANSCTRL_REQ_FIRMWARE_VERSION = 0x3018,
        /// <summary>
        /// OP_CODE :  0x3019, Payload Size :  0x0064
        /// </summary>
        [StringValueAttribute("Send firmware ARM")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_FIRMWARE_ARM = 0x3019,
        /// <summary>
        /// OP_CODE :  0x3020, Payload Size :  0x0080
        /// </summary>
        [StringValueAttribute("Send firmware AVR")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_FIRMWARE_AVR = 0x3020,
        /// <summary>
        /// OP_CODE :  0x3021, Payload Size :  0x0029
        /// </summary>
        [StringValueAttribute("Send firmware ZPRO STACK")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_FIRMWARE_ZPROSTACK = 0x3021,
        /// <summary>
        /// OP_CODE :  0x3022, Payload Size :  0x0002 + 0x0004, MAC response
        /// </summary>
        [StringValueAttribute("Send Wake-up Interval")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_WAKEUP_INTERVAL = 0x3022,
        /// <summary>
        /// OP_CODE :  0x3023, Payload Size :  0x0002, MAC response
        /// </summary>
        [StringValueAttribute("Send RF ON")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_RF_ON = 0x3023,
        /// <summary>
        /// OP_CODE :  0x3024, Payload Size :  0x0002, MAC response
        /// </summary>
        [StringValueAttribute("Send RF OFF")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_RF_OFF = 0x3024,
        /// <summary>
        /// this will perform a room move and extend the guest and staff status in the room with
        /// the source guest key, OP_CODE :  0x3025, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Add Guests")]
        MHAL_MSG_CLASS_TRANSCTRL_ADD_GUESTS = 0x3025,
        /// <summary>
        /// the guest may latch/Unlatch if his GUEST_KEY.KEY_MODE = LOD_LATCHOPEN. OP_CODE :  0x3027, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Latch/Unlatch lock - toggle")]
        MHAL_MSG_CLASS_TRANSCTRL_LATCH_UNLATCH_TOGGLE = 0x3027,
        /// <summary>
        /// OP_CODE :  0x3028, Payload Size :  0x0002 + 0x0004
        /// </summary>
        [StringValueAttribute("Send UNJOIN")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_UNJOIN = 0x3028,
        /// <summary>
        /// This message sends binary files for updating the DS embedded environment. This message is File Transfer 
        /// Protocol and it will respond with a separate message that the user should wait for before sending the next 
        /// message. This message is designed only to send the Embedded environment information to the DS. It will optionally 
        /// restart the DS directly after the information has been sent. The Blocks may be sent sequentially or in random 
        /// order if required. Currently the compiler on the ARM 7 is least first encoded so the bytes of the characters needs 
        /// to be reversed for the first DWORD of every file in the transfer therefor it will be easier for users of this
        /// message to only send sequential blocks. The + bytes in the payload here are indicating the first DWORD should be 
        /// arrive least significant byte first. OP_CODE :  0x3029, Payload Size :  0x0004 + DATA(0400) + 0X0004.
        /// </summary>
        [StringValueAttribute("Send All HUB firmware")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_ALL_HUB_FIRMWARE = 0x3029,
        /// <summary>
        /// This message sends binary files for updating the Lock embedded environment. This message is File Transfer Protocol and 
        /// it will respond with a separate message that the user should wait for before sending the next message. This message is 
        /// designed only to send the Embedded environment information to the Lock. It will optionally restart the Lock directly 
        /// after the information has been sent. The Blocks may be sent sequentially or in random order if required. Currently the 
        /// compiler on the ARM 7 is least first encoded so the bytes of the characters needs to be reversed for the first DWORD of 
        /// every file in the transfer therefor it will be easier for users of this message to only send sequential blocks. The +
        /// bytes in the payload here are indicating the first DWORD should arrive least significant byte first. OP_CODE :  0x3030, 
        /// Payload Size :  0x0004 +DATA(0420) + 0x0004
        /// </summary>
        [StringValueAttribute("Send All LOCK firmware")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_ALL_LOCK_FIRMWARE = 0x3030,
        /// <summary>
        /// OP_CODE :  0x3031, Payload Size :  0x0002 + 0x0002.
        /// </summary>
        [StringValueAttribute("Get HUB Stats info")]
        MHAL_MSG_CLASS_TRANSCTRL_GET_HUB_INFO = 0x3031,
        /// <summary>
        /// OP_CODE :  0x3032, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Send Add VIP Key")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_ADD_VIP_KEY = 0x3032,
        /// <summary>
        /// OP_CODE :  0x3033, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Send Update VIP Key")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_UPDATE_VIP_KEY = 0x3033,
        /// <summary>
        /// OP_CODE :  0x3034, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Send Delete VIP Key")]
        MHAL_MSG_CLASS_TRANSCTRL_SND_DELETE_VIP_KEY = 0x3034,
        /// <summary>
        /// OP_CODE :  0x4001, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Cancel Card")]
        MHAL_MSG_CLASS_OPERATION_CANCEL_CARD = 0x4001,
        /// <summary>
        /// OP_CODE :  0x4002, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Block Guests")]
        MHAL_MSG_CLASS_OPERATION_BLOCK_GUESTS = 0x4002,
        /// <summary>
        /// OP_CODE :  0x4003, Payload Size :  0x0002 + 0x0010
        /// </summary>
        [StringValueAttribute("Unblock Guests")]
        MHAL_MSG_CLASS_OPERATION_UNBLOCK_GUESTS = 0x4003,
        /// <summary>
        /// OP_CODE :  0x4004, Payload Size :  0x0002 + 0x0010
        /// </summary>
        [StringValueAttribute("Block Staff")]
        MHAL_MSG_CLASS_OPERATION_BLOCK_STAFF = 0x4004,
        /// <summary>
        /// OP_CODE :  0x4005, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Unblock Staff")]
        MHAL_MSG_CLASS_OPERATION_UNBLOCK_STAFF = 0x4005,
        /// <summary>
        /// OP_CODE :  0x4006, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Cancel Guests")]
        MHAL_MSG_CLASS_OPERATION_CANCEL_GUESTS = 0x4006,
        /// <summary>
        /// OP_CODE :  0x4007, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Block Group of Staff")]
        MHAL_MSG_CLASS_OPERATION_BLOCK_GROUP_STAFF = 0x4007,
        /// <summary>
        /// OP_CODE :  0x4008, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Unblock Group of Staff")]
        MHAL_MSG_CLASS_OPERATION_UNBLOCK_GROUP_STAFF = 0x4008,
        /// <summary>
        /// OP_CODE :  0x4009, Payload Size :  0x0002 + 0x0010(data), MAC response
        /// </summary>
        [StringValueAttribute("ELO key - ON")]
        MHAL_MSG_CLASS_OPERATION_ELO_KEY_ON = 0x4009,
        /// <summary>
        /// OP_CODE :  0x4010, Payload Size :  0x0002 + 0x0010(data), MAC response.
        /// </summary>
        [StringValueAttribute("ELO key -OFF")]
        MHAL_MSG_CLASS_OPERATION_ELO_KEY_OFF = 0x4010,
        /// <summary>
        /// OP_CODE :  0x4011, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Passage Default - Latch Lock")]
        MHAL_MSG_CLASS_OPERATION_PASSAGE_DEFAULT_LATCH = 0x4011,
        /// <summary>
        /// OP_CODE :  0x4012, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Passage Always - Unlatch Lock")]
        MHAL_MSG_CLASS_OPERATION_PASSAGE_ALWAYS_UNLATCH = 0x4012,
        /// <summary>
        /// OP_CODE :  0x4014, Payload Size :  0x0002
        /// </summary>
        [StringValueAttribute("Extend Guest Stay")]
        MHAL_MSG_CLASS_OPERATION_EXTENDED_GUEST_STAY = 0x4014,
        /// <summary>
        /// This results in an Interrogation Lock Status and a Lock Chargeable Event - Battery event at the Hub 
        /// and at the cloud as a result of this transaction if battery not more than 24 hours old. 
        /// The Lock Status returned is for the lock not the room. OP_CODE :  0x4015, Payload Size :  0x0002.
        /// </summary>
        [StringValueAttribute("Interrogation request")]
        MHAL_MSG_CLASS_OPERATION_INTEROGATION_REQUEST = 0x4015,
        /// <summary>
        /// OP_CODE :  0x4016, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Adjust DST")]
        MHAL_MSG_CLASS_OPERATION_ADJUST_DST = 0x4016,
        /// <summary>
        /// This message is used to move all locks (and associated hubs) forward back an hour at a specified time. 
        /// Set CounterCode = 0x30303030 to move the lock forward an hour, forward is defined as spring forward." 
        /// Set CounterCode = 0x31313131 to move the lock back an hour, back is defined as fall back. OP_CODE :  0x4017, 
        /// Payload Size :  0x0002 + 0x0002
        /// </summary>
        [StringValueAttribute("Adjust Lock Time")]
        MHAL_MSG_CLASS_OPERATION_ADJUST_LOCK_TIME = 0x4017,
        /// <summary>
        /// OP_CODE :  0x4018, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Request firmware versions")]
        MHAL_MSG_CLASS_OPERATION_REQUEST_FIRMWARE_VERSION = 0x4018,
        /// <summary>
        /// OP_CODE :  0x4019, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send new firmware to ARM")]
        MHAL_MSG_CLASS_OPERATION_SEND_NEW_FIRMWARE_TO_ARM = 0x4019,
        /// <summary>
        /// OP_CODE :  0x4020, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send new firmware to AVR")]
        MHAL_MSG_CLASS_OPERATION_SEND_NEW_FIRMWARE_TO_AVR = 0x4020,
        /// <summary>
        /// These will be processed and combined into a single message to Z-Pro to send to the lock
        /// OP_CODE :  0x4021, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send new firmware to Z-Pro Stack")]
        MHAL_MSG_CLASS_OPERATION_SEND_NEW_FIRMWARE_TO_ZPRO_STACK = 0x4021,
        /// <summary>
        /// This message is used to change "the WakeUp interval on the lock". If it does not respond to the request then the 
        /// sender should wait for its reply and it will be sent when the lock responds and handles the request. 
        /// OP_CODE :  0x4022, Payload Size :  0x0002 + 0X0010(data)
        /// </summary>
        [StringValueAttribute("Change wake up interval")]
        MHAL_MSG_CLASS_OPERATION_CHANGE_WAKE_UP_INTERVAL = 0x4022,
        /// <summary>
        /// OP_CODE :  0x4023, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send RF On to a list of hubs")]
        MHAL_MSG_CLASS_OPERATION_SEND_RF_ON_TO_LIST_OF_HUBS = 0x4023,
        /// <summary>
        /// OP_CODE :  0x4024, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send RF Off to a list of hubs")]
        MHAL_MSG_CLASS_OPERATION_SEND_RF_OFF_TO_LIST_OF_HUBS= 0x4024,
       /// <summary>
       /// This will change the guest stay extension if the lock does not have a guest staus record then the same key 
       /// but as a new key with the new stay. This will perform a room move of the room is different otherwise it 
       /// will just update the stay. OP_CODE :  0X4025, Payload Size :  0x0002 + 0x0010(data), MAC response
       /// </summary>
        [StringValueAttribute("Send Change Room Key")]
        MHAL_MSG_CLASS_OPERATION_ADD_ROOM = 0x4025,
        /// <summary>
        /// OP_CODE :  0x4026, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Resequence Key")]
        MHAL_MSG_CLASS_OPERATION_SEND_RESEQUENCE_KEY = 0x4026,
        /// <summary>
        /// OP_CODE :  0x4027, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Latch/Unlatch lock - toggle")]
        MHAL_MSG_CLASS_OPERATION_LATCH_UNLATCH_TOGGLE = 0x4027,
        /// <summary>
        /// OP_CODE :  0x4028, Payload Size :  0x0002 + 0x0010(data), MAC response.
        /// </summary>
        [StringValueAttribute("ELO - toggle")]
        MHAL_MSG_CLASS_OPERATION_ELO_TOGGLE = 0x4028,
        /// <summary>
        /// OP_CODE :  0x4032, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Add VIP Key")]
        MHAL_MSG_CLASS_OPERATION_ADD_VIP_KEY = 0x4032,
        /// <summary>
        /// OP_CODE :  0x4033, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Update VIP Key")]
        MHAL_MSG_CLASS_OPERATION_UPDATE_VIP_KEY = 0x4033,
        /// <summary>
        /// OP_CODE :  0x4034, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Delete VIP Key")]
        MHAL_MSG_CLASS_OPERATION_DELETE_VIP_KEY = 0x4034,
        /// <summary>
        /// OP_CODE :  0x4100, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send ESS Staff Keys Image")]
        MHAL_MSG_CLASS_OPERATION_SEND_ESS_STAFF_KEYS_IMAGE = 0x4100,
        /// <summary>
        /// OP_CODE :  0x4101, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Get ESS Staff Keys Image")]
        MHAL_MSG_CLASS_OPERATION_GET_ESS_STAFF_KEYS_IMAGE = 0x4101,
        /// <summary>
        /// OP_CODE :  0x4102, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send ESS Config")]
        MHAL_MSG_CLASS_OPERATION_SEND_ESS_CONFIG = 0x4102,
        /// <summary>
        /// OP_CODE :  0x4103, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Clock In")]
        MHAL_MSG_CLASS_OPERATION_CLOCK_IN = 0x4103,
        /// <summary>
        /// OP_CODE :  0x4104, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Clock Out")]
        MHAL_MSG_CLASS_OPERATION_CLOCK_OUT = 0x4104,
        /// <summary>
        /// OP_CODE :  0x4105, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Secure Shift Time & Attendance Notification")]
        MHAL_MSG_CLASS_OPERATION_ESS_SEND_TA_NOTIFICATION = 0x4105,
        /// <summary>
        /// OP_CODE :  0x4106, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Secure Shift Guest Notification")]
        MHAL_MSG_CLASS_OPERATION_ESS_SEND_GUEST_NOTIFICATION = 0x4106,
        /// <summary>
        /// OP_CODE :  0x4107, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Secure Shift Paging Notification")]
        MHAL_MSG_CLASS_OPERATION_ESS_SEND_PAGING_NOTIFICATION = 0x4107,
        /// <summary>
        /// OP_CODE :  0x4108, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send Secure Shift Off/On Line Status Notification")]
        MHAL_MSG_CLASS_OPERATION_ESS_SEND_OFF_ON_LINE_NOTIFICATION = 0x4108,
        /// <summary>
        /// OP_CODE :  0x4109, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Send ESS Staff Messages Image")]
        MHAL_MSG_CLASS_OPERATION_SEND_ESS_STAFF_MESSAGES_IMAGE = 0x4109,
        /// <summary>
        /// OP_CODE :  0x4110, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Get ESS Staff Messages Image")]
        MHAL_MSG_CLASS_OPERATION_GET_ESS_STAFF_MESSAGES_IMAGE = 0x4110,
        /// <summary>
        /// OP_CODE :  0x4111, Payload Size :  0x0002 + 0x0010(data)
        /// </summary>
        [StringValueAttribute("Get ESS Staff Audits")]
        MHAL_MSG_CLASS_OPERATION_GET_ESS_STAFF_AUDITS = 0x4111,
        /// <summary>
        /// OP_CODE :  0x4112
        /// </summary>
        [StringValueAttribute("NA Last Message")]
        MHAL_MSG_CLASS_LAST = 0x4112

    };
    #endregion

    #region Server tier

    /// <summary>
    /// Marked serializable so a value can cross a service or remoting boundary, where it travels as
    /// its underlying integer; renumbering an existing member changes what the other side reads.
    /// </summary>
    [Serializable]
    public enum eMessageACK
    {
        /// <summary>
        /// Zero is also the default value of this enum, so an uninitialised or unparsed
        /// acknowledgement reads as a decode error rather than as success.
        /// </summary>
        DecodeError = 0,

        /// <summary>
        /// The receiver did not recognise the message class; compare with eMessageClass.UNDEFINDED,
        /// which is the class-side marker for the same situation.
        /// </summary>
        UnknownMsgClass = 1,
        /// <summary>
        /// A plain acknowledgement that leaves the session open, unlike ACKEndSession, which
        /// acknowledges and closes it.
        /// </summary>
        eACK = 2,
        /// <summary>
        /// A negative acknowledgement that also ends the session, so the sender gets no further
        /// exchange on it and must open a new session to retry.
        /// </summary>
        NACKEndSession = 3,

        /// <summary>
        /// ACKEndSession
        /// </summary>
        ACKEndSession = 4,     
    }
    /// <summary>
    /// These numbers are wire values shared with the other tiers, not an ordinal sequence; the gaps
    /// are deliberate, so insert new classes with explicit values and never let them be renumbered.
    /// </summary>
    [Serializable]
    public enum eMessageClass
    {
        /// <summary>
        /// Values from 0x01 to 0x07 form the gateway and network control group; 0x06 has no member,
        /// so an incoming 0x06 does not map to any named class.
        /// </summary>
        GatewayConfiguration = 0x01,
        /// <summary>
        /// ZigBee and Zigbee are spelled differently across members; refer to them as they stand,
        /// because serialized or reflected names must match exactly.
        /// </summary>
        ZigBeeNetworkControl = 0x02,        
        /// <summary>
        /// Serialized through the integer, so this value must match the peer's table; changing it
        /// to fill the gap would break older receivers.
        /// </summary>
        StatusRequest = 0x03,
        /// <summary>
        /// Written without spaces around the equals sign, but it is an ordinary explicit value like
        /// its neighbours.
        /// </summary>
        ZigbeeMiscControl=0x04,
        /// <summary>
        /// Firmware control gets its own class, separate from the other miscellaneous ZigBee
        /// controls at 0x04.
        /// </summary>
        ZigbeeFirmwareMiscControl = 0x05,
      
        /// <summary>
        /// The value jumps from 0x05 to 0x07, so code that assumes the classes are contiguous must
        /// not be used with this enum.
        /// </summary>
        DeleteDevice = 0x07,
        /// <summary>
        /// LockConfiguration
        /// </summary>
        LockConfig = 0x10,
        /// <summary>
        /// Lock configuration and control take 0x10 and 0x11, which keeps them apart from the
        /// gateway block below 0x10 and the reporting block from 0x20.
        /// </summary>
        LockControl = 0x11,
        /// <summary>
        /// From here to 0x32 the values mostly run in order, one per report or request type; each
        /// is a wire value and must keep its number.
        /// </summary>
        GatewayRouterIdentification = 0x20,
        /// <summary>
        /// The status counterpart of GatewayRouterIdentification at 0x20.
        /// </summary>
        GatewayRouterStatus = 0x21,

        /// <summary>
        /// GatewayNetworkTopology
        /// </summary>
        ZigbeeNetworkTopology = 0x22,

        /// <summary>
        /// The value follows ZigbeeNetworkTopology at 0x22, so the member named
        /// GatewayNetworkTopology in its own comment is in fact the one at 0x22.
        /// </summary>
        LockIdentification = 0x23,

        /// <summary>
        /// A lock event class, separate from the audit class at 0x25.
        /// </summary>
        LockEvent = 0x24,

        /// <summary>
        /// Audit records use their own class so they can be routed apart from live lock events.
        /// </summary>
        LockAudit = 0x25,

        /// <summary>
        /// Reports upload or update progress for a lock; ProgressTransactionUpdate at 0xEEA6 is a
        /// different class value.
        /// </summary>
        LockUpdateProgress = 0x26,

        /// <summary>
        /// A catch-all request class; requests that have a dedicated class should use it rather
        /// than this one.
        /// </summary>
        MiscellaneousRequest = 0x27,

        /// <summary>
        /// Carries the result of a transaction-controlled command, which is sent once and then
        /// waits for this reply.
        /// </summary>
        TransactionResponse = 0x28,

        /// <summary>
        /// Reports radio state, matching the RF on and off message types in eMHAL_MSG_TYPE.
        /// </summary>
        RFState = 0x29,
        /// <summary>
        /// 0x30 follows 0x29 directly, so the numbering here is hexadecimal, not decimal; 0x2A to
        /// 0x2F are unused.
        /// </summary>
        LockStatus = 0x30,

        /// <summary>
        /// ZacRequest is named as it stands; nothing in this file gives its meaning.
        /// </summary>
        ZacRequest = 0x31,

        /// <summary>
        /// This using for Message Testing purposes. Internal use only.
        /// </summary>
        TestReport = 0x32,
        /// <summary>
        /// 0x3D stands apart from the 0x3x run, so 0x33 to 0x3C are unassigned.
        /// </summary>
        LockProgrammingAborted = 0x3D,
        /// <summary>
        /// UIF to VIP server command
        /// </summary>
        VIPMessageCommand = 0x1001,

        /// <summary>
        /// The event-side partner of VIPMessageCommand at 0x1001.
        /// </summary>
        VIPMessageEvent = 0x1002,
        /// <summary>
        /// Values from 0xC000 form a status block whose values do not fit a byte, so any serializer
        /// must carry at least 16 bits.
        /// </summary>
        GatewayConnectionStatus = 0xC000,
        /// <summary>
        /// Reports delivery status for a message, as opposed to the gateway and lock connection
        /// states on either side of it.
        /// </summary>
        MessageDeliveryStatus = 0xC001,
        /// <summary>
        /// Server to UIF response that the server is aware of a lock connection status
        /// </summary>
        LockConnectionStatus = 0xC002,

        /// <summary>
        /// PMS bridge classes start at 0xC100, with one value for each direction.
        /// </summary>
        PMSToEplexMessage = 0xC100,

        /// <summary>
        /// The reverse direction of PMSToEplexMessage, 0xC101 against 0xC100; keep the pair
        /// adjacent.
        /// </summary>
        EplexToPMSMessage = 0xC101,
        /// <summary>
        /// 0xEEA6 sits apart from the other blocks; it is a wire value, so never move it to fill a
        /// gap.
        /// </summary>
        ProgressTransactionUpdate = 0xEEA6,
        /// <summary>
        /// Undefined Message Class.
        /// </summary>
        METADATA_REQUEST = 0x1003,
        METADATA_XML_DATA = 0x1004,
        UNDEFINDED = 0xFFFF,
    }
    #endregion
}
