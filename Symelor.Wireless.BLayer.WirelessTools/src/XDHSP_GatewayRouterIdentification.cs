/*
 * Keeps the identity of one or more controllers: type, gateway and node IDs, several firmware
 * versions, MAC address, build time and radio channel. It converts these to and from attributes
 * numbered 0x2000 to 0x2009. When decoding, MapFromAttributs writes each incoming attribute into
 * the public properties, and AddToList saves those properties as a ControllerInfo each time a new
 * record starts. When encoding, MapToAttributs first loads list entry iIndex back into the
 * properties and then returns the single value that the attribute ID asks for. Entries are kept
 * unique by MAC address, and the comparison goes through a static scratch array shared by every
 * instance.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Collections;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The public properties serve as a working record for one controller: decoding writes into
    /// them, encoding reads from them, and m_ControllerList holds the saved records.
    /// </summary>
    [Serializable]
    public class XDHSP_GatewayRouterIdentification : XDHSP
    {

        /// <summary>
        /// Holds one controller's values as stored in the list. It has no channel field, so
        /// ZigbeeChannel lives only in the working properties and gives the same value for every
        /// index when encoding.
        /// </summary>
        [Serializable]
        public class ControllerInfo
        {
            public byte m_ControlerType;
            public ushort m_IdGatewayID;
            public ushort m_NodeID;
            public ushort m_ControlerVersion;
            public ushort m_AVRVersion;
            public ushort m_AVRBootVersion;
            public ushort m_EmberVersion;
            public DateTime m_ControllerBuildDate;
            /// <summary>
            /// Starts as six zero bytes, but both AddToList overloads and MapToAttributs replace it
            /// with copies sized to the source array, so its length is not fixed at six.
            /// </summary>
            public Byte[] m_MACAddress = new Byte[6];
        }
        #region Data
        /// <summary>
        /// These values are the attribute IDs that both map methods switch on; an ID outside 0x2000
        /// to 0x2009 reaches the default branch.
        /// </summary>
        public enum eGatewayRouterIdentificationAttributes
        {
            /// <summary>
            /// The value of this attribut defines the Class of a controler 
            /// ESGIP_HUB_ID_CR_BAR = 0,
            /// ESGIP_HUB_ID_ESD_HUB = 1
            /// </summary>
            ESGIP_HUB_ID_CTRL_TYPE = 0x2000,   //byte ESGIPHUBIDCTRLTYPE
            /// <summary>
            ///The unique ID of a controller
            ///In zone the MSB has to be zero
            /// </summary>
            ESGIP_HUB_ID_GATEWAY_ID = 0x2001,
            /// <summary>
            /// The NWK ID of a Controller
            /// </summary>
            ESGIP_HUB_ID_NODE_ID = 0x2002,
            /// <summary>
            /// Version of the Controller
            /// </summary>
            ESGIP_HUB_ID_HUB_VERSION = 0x2003,
            /// <summary>
            /// Version of AVR
            /// </summary>
            ESGIP_HUB_ID_AVR_VERSION = 0x2004,
            /// <summary>
            /// Version of AVR bootLoader
            /// </summary>
            ESGIP_HUB_ID_AVRBOOT_VERSION = 0x2005,
            /// <summary>
            /// Version of the ember
            /// </summary>
            ESGIP_HUB_ID_EMBER_VERSION = 0x2006,
            /// <summary>
            /// MAC address of the controller
            /// </summary>
            ESGIP_HUB_ID_HUB_MAC = 0x2007,
            /// <summary>
            /// Build time of the controller in UTC
            /// </summary>
            ESGIP_HUB_ID_HUB_BUILD_TIME = 0x2008,
            /// <summary>
            /// Channel that the zigbee is working on
            /// </summary>
            ESGIP_HUB_ID_ZIGBEE_CHANNEL = 0x2009
        }

        public byte ControlerType { get; set; }
        public UInt16 IdGatewayID { get; set; }
        public UInt16 NodeID { get; set; }
        /// <summary>
        /// Unlike its neighbours, this property is backed by the explicit field m_ControlerVersion.
        /// </summary>
        public UInt16 ControllerVersion { get { return m_ControlerVersion; } set { m_ControlerVersion = value; } }
        public UInt16 AVRVersion { get; set; }
        public UInt16 AVRBootVersion { get; set; }
        public UInt16 EmberVersion { get; set; }
        /// <summary>
        /// Starts as six zero bytes. The setter stores the given array reference unchanged, so
        /// after a MAC attribute is decoded this is the incoming data array itself.
        /// </summary>
        private Byte[] m_MACAddress = new Byte[6];
        public Byte[] MACAddress { get {return m_MACAddress;} set{ m_MACAddress = value;} }
        public DateTime ControllerBuildDate {get; set; }
        /// <summary>
        /// Not part of ControllerInfo, so AddToList does not save it and MapToAttributs does not
        /// restore it per index.
        /// </summary>
        public byte ZigbeeChannel { get; set; }
        

        private UInt16 m_ControlerVersion;
        /// <summary>
        /// The saved records. Init creates it empty, and its Count is the item count that
        /// GetMessageItemCT reports.
        /// </summary>
        private List<ControllerInfo> m_ControllerList;

        /// <summary>
        /// Static scratch space, so every instance shares it. MACExistInList fills it just before
        /// the Find call because the static predicate can only see static state; the fill must come
        /// before the search.
        /// </summary>
        static Byte[] CurrentMACAddress;
        #endregion
        #region Method
        /// <summary>
        /// The constructor runs Init, so the list exists and is empty as soon as the object is
        /// built.
        /// </summary>
        public XDHSP_GatewayRouterIdentification(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Calling base.Init first and then creating a new list means any later call to Init drops
        /// every saved controller.
        /// </summary>
        protected override void Init()
        {
            base.Init();
            //build list with all the controllers for the index
            m_ControllerList = new List<ControllerInfo>();



        }

        public IList<ControllerInfo> GetControllerList()
        {
            // Callers get a read-only view, so entries can be added only through the AddToList
            // overloads; each ControllerInfo in the view can still be changed.
            return m_ControllerList.AsReadOnly();
        }

        /// <summary>
        /// Saves the current property values as a new entry unless that MAC address is already
        /// listed. Any exception, such as a null MACAddress, is logged and swallowed, so callers
        /// get no signal that the entry was skipped.
        /// </summary>
        public void AddToList()
        {
            try
            {
                ControllerInfo c = new ControllerInfo();
                c.m_ControlerType = this.ControlerType;
                c.m_ControlerVersion = this.ControllerVersion;
                c.m_AVRVersion = this.AVRVersion;
                c.m_AVRBootVersion = this.AVRBootVersion;
                c.m_ControllerBuildDate = this.ControllerBuildDate;
                c.m_EmberVersion = this.EmberVersion;
                // A copy keeps the stored entry from sharing its array with the working MACAddress
                // property.
                c.m_MACAddress = new Byte[this.MACAddress.Length];
                this.MACAddress.CopyTo(c.m_MACAddress, 0);
                c.m_IdGatewayID = this.IdGatewayID;
                c.m_NodeID = this.NodeID;

                // The MAC check makes this call safe to repeat: if both an end-of-set marker and
                // the next type attribute trigger a save of the same record, the second save is
                // skipped because the MAC is already present.
                if (MACExistInList() == false)
                    m_ControllerList.Add(c);
            }
            catch (Exception e)
            {
                XDHSP.m_EventLog.LogError(("XDHSP_GatewayRouterIdentification:AddToList2 failed:"), e);
            }
        }
        /// <summary>
        /// Loads the given item into the working properties and then appends the item itself, not a
        /// copy, so later changes to the item show up in the list. Returns false for a null item, a
        /// MAC already in the list, or an exception; in the duplicate case the properties have
        /// still been overwritten.
        /// </summary>
        public bool AddToList(ControllerInfo AnItem)
        {
            bool Ret = true;
            try
            {
                if (AnItem != null)
                {
                    this.ControlerType = AnItem.m_ControlerType;
                    this.ControllerVersion = AnItem.m_ControlerVersion;
                    this.AVRVersion = AnItem.m_AVRVersion;
                    this.AVRBootVersion = AnItem.m_AVRBootVersion;
                    this.ControllerBuildDate = AnItem.m_ControllerBuildDate;
                    this.EmberVersion = AnItem.m_EmberVersion;
                    // MACExistInList reads MACAddress, so the item's MAC must be copied into it
                    // before the duplicate check.
                    this.MACAddress = new Byte[AnItem.m_MACAddress.Length];
                    AnItem.m_MACAddress.CopyTo(this.MACAddress, 0);
                    this.NodeID = AnItem.m_NodeID;
                    this.IdGatewayID = AnItem.m_IdGatewayID;

                    if (MACExistInList() == false)
                        m_ControllerList.Add(AnItem);
                    else
                        Ret = false;
                }
                else
                    Ret = false;
            }
            catch (Exception e)
            {
                Ret = false;
                XDHSP.m_EventLog.LogError(("XDHSP_GatewayRouterIdentification:AddToList1 failed: "), e);
            }
            return Ret;
        }

        /// <summary>
        /// Returns all ten enum values, 0x2000 through 0x2009, boxed in an Array of the enum type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eGatewayRouterIdentificationAttributes eEnum = new eGatewayRouterIdentificationAttributes();
            return Enum.GetValues(eEnum.GetType());
        }

        /// <summary>
        /// Returns 1 only when the list does not exist; an existing but empty list gives 0.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            if (m_ControllerList != null)
                return m_ControllerList.Count;
            else
                return 1;
        }

        /// <summary>
        /// Handles one attribute per call and returns false only when an exception was caught and
        /// logged. Unknown IDs fall to the default branch and still return true.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool Ret = true;
            try
            {

                if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID)
                {
                    Byte[] Data = ((Byte[])(oData));
                    object o = TransactionID;
                    // Reads a value the size of a uint from the bytes into the boxed
                    // TransactionID, which is then converted back to UInt32.
                    XDHSP.DeSerialize(ref Data, Marshal.SizeOf<uint>(TransactionID), TransactionID.GetType(), ref o);
                    TransactionID = Convert.ToUInt32(o);                    
                    Ret = true;
                }
                //new index
                else if (ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS)
                {
                    // Reaching the end of a set at index 2 or higher saves the record built so
                    // far. At index 1 nothing is saved, so a message that only ever reaches index
                    // 1 leaves the list empty.
                    if (iIndex > 1)
                    {
                        this.AddToList();
                    }
                }
                else
                {
                    eGatewayRouterIdentificationAttributes IDEnum = (eGatewayRouterIdentificationAttributes)ID;

                    switch (IDEnum)
                    {
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_CTRL_TYPE:
                            // The type attribute opens a new record. For example, when it arrives
                            // with iIndex 2, the values gathered so far are saved first and only
                            // then overwritten, so the previous controller is not lost.
                            if (iIndex > 1)
                            {
                                this.AddToList();
                            }
                            // The bytes are turned into a hex string and read back as a hex number.
                            String valueStr = XDHSP.HexEncoder.ToString((byte[])oData);
                            // Parsing in base 16 means a string above FF (255), such as three or
                            // more significant hex digits, makes Convert.ToByte throw; the catch
                            // turns that into a false return.
                            this.ControlerType = Convert.ToByte(valueStr, 16);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_ID:
                            Byte[] IdGatewayIDData = ((Byte[])(oData));
                            object oIdGatewayID = IdGatewayID;
                            // Each 16-bit field follows the same pattern: box the current value to
                            // supply its type, read that many bytes into the box, then unbox or
                            // convert back.
                            XDHSP.DeSerialize(ref IdGatewayIDData, Marshal.SizeOf<UInt16>(IdGatewayID), IdGatewayID.GetType(), ref oIdGatewayID);
                            this.IdGatewayID = (UInt16)oIdGatewayID;
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NODE_ID:
                            Byte[] NodeIDData = ((Byte[])(oData));
                            object oNodeID = NodeID;
                            XDHSP.DeSerialize(ref NodeIDData, Marshal.SizeOf<UInt16>(NodeID), NodeID.GetType(), ref oNodeID);
                            this.NodeID = Convert.ToUInt16(oNodeID);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_VERSION:
                            Byte[] ControllerVersionData = ((Byte[])(oData));
                            object oControlerVersion = ControllerVersion;
                            XDHSP.DeSerialize(ref ControllerVersionData, Marshal.SizeOf<UInt16>(ControllerVersion), ControllerVersion.GetType(), ref oControlerVersion);
                            this.ControllerVersion = Convert.ToUInt16(oControlerVersion);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_AVR_VERSION:
                            Byte[] AVRVersionData = ((Byte[])(oData));
                            object oAVRVersion = AVRVersion;
                            XDHSP.DeSerialize(ref AVRVersionData, Marshal.SizeOf<UInt16>(AVRVersion), AVRVersion.GetType(), ref oAVRVersion);
                            this.AVRVersion = Convert.ToUInt16(oAVRVersion);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_AVRBOOT_VERSION:
                            Byte[] AVRBootVersionData = ((Byte[])(oData));
                            object oAVRBootVersion = AVRBootVersion;
                            XDHSP.DeSerialize(ref AVRBootVersionData, Marshal.SizeOf<UInt16>(AVRBootVersion), AVRBootVersion.GetType(), ref oAVRBootVersion);
                            this.AVRBootVersion = Convert.ToUInt16(oAVRBootVersion);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_EMBER_VERSION:
                            Byte[] EmberVersionData = ((Byte[])(oData));
                            object oEmberVersion = EmberVersion;
                            XDHSP.DeSerialize(ref EmberVersionData, Marshal.SizeOf<UInt16>(EmberVersion), EmberVersion.GetType(), ref oEmberVersion);
                            this.EmberVersion = Convert.ToUInt16(oEmberVersion);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_MAC:
                            // The property ends up referring to oData itself, so its length is
                            // whatever arrived; the AddToList overloads copy it before storing.
                            MACAddress = new Byte[6];
                            MACAddress = ((Byte[])(oData));
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_BUILD_TIME:
                            Byte[] DateData = ((Byte[])(oData));
                            UInt32 ut = 0;
                            object o1 = ut;
                            // The build time arrives as a 32-bit unsigned count and is turned into
                            // a DateTime by ConvertToDateTime.
                            XDHSP.DeSerialize(ref DateData, Marshal.SizeOf<UInt32>(ut), ut.GetType(), ref o1);
                            ut = Convert.ToUInt32(o1);
                            this.ControllerBuildDate = ConvertToDateTime(ut);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_ZIGBEE_CHANNEL:
                            Byte[] ChannelData = ((Byte[])(oData));
                            object oChannel = ZigbeeChannel;
                            // The channel is a single byte, read with the same
                            // deserialize-then-convert pattern as the wider fields.
                            XDHSP.DeSerialize(ref ChannelData, Marshal.SizeOf<byte>(ZigbeeChannel), ZigbeeChannel.GetType(), ref oChannel);
                            this.ZigbeeChannel = Convert.ToByte(oChannel);
                            break;
                        default:
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                Ret = false;
                XDHSP.m_EventLog.LogError(("XDHSP_GatewayRouterIdentification:MapFromAttributs failed: "), e);
            }

            return Ret;
        }

        /// <summary>
        /// For encoding, the base class asks for one attribute at a time along with an item index.
        /// The method returns the value in oData and its wire type in AType, and returns false for
        /// an ID it does not handle or on an exception.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool Ret = true;
            try
            {
                // An index at or beyond Count skips the load, so the answer comes from whatever
                // the properties last held; the channel is never loaded here.
                if ((m_ControllerList != null) && (m_ControllerList.Count > iIndex))
                {
                    ControllerInfo c = m_ControllerList[iIndex];
                    this.ControlerType = c.m_ControlerType;
                    this.IdGatewayID = c.m_IdGatewayID;
                    this.NodeID = c.m_NodeID;
                    this.ControllerVersion = c.m_ControlerVersion;
                    this.AVRVersion = c.m_AVRVersion;
                    this.AVRBootVersion = c.m_AVRBootVersion;
                    this.EmberVersion = c.m_EmberVersion;
                    this.ControllerBuildDate = c.m_ControllerBuildDate;
                    // The working property gets its own copy, so the entry's array is not shared
                    // with MACAddress.
                    this.MACAddress = new Byte[c.m_MACAddress.Length];
                    c.m_MACAddress.CopyTo(this.MACAddress, 0);
                }

                // Global IDs such as the transaction ID are not handled here; they fall to the
                // default branch and return false.
                eGatewayRouterIdentificationAttributes IDEnum = (eGatewayRouterIdentificationAttributes)ID;
                switch (IDEnum)
                {

                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_CTRL_TYPE:
                        oData = ControlerType;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_ID:
                        oData = IdGatewayID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NODE_ID:
                        oData = NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_VERSION:
                        oData = ControllerVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_AVR_VERSION:
                        oData = AVRVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_AVRBOOT_VERSION:
                        oData = AVRBootVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_EMBER_VERSION:
                        oData = EmberVersion;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_MAC:
                        oData = MACAddress;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_HUB_BUILD_TIME:
                        // The reverse of the decode path: ConvertDateTimeToZCL turns the DateTime
                        // back into the 32-bit value that is sent as an unsigned 32-bit attribute.
                        oData = this.ConvertDateTimeToZCL(ControllerBuildDate);
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_ZIGBEE_CHANNEL:
                        oData = ZigbeeChannel;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    default:
                        Ret = false;
                        break;
                }
            }
            catch (Exception e)
            {
                Ret = false;
                XDHSP.m_EventLog.LogError(("XDHSP_GatewayRouterIdentification:MapToAttributs failed: "), e);
            }
            return Ret;

        }
        #endregion
        /// <summary>
        /// Does this comparisation of 2 mac
        /// </summary>
        /// <param name="obj">
        /// type of  ControllerInfo
        /// </param>
        //find predicates
        private static bool IsEqualMACAddress(ControllerInfo obj)
        {
            // Used as a Find predicate. It compares the entry's MAC with the static
            // CurrentMACAddress using HexEncoding.CompareByteArrays, so it gives correct results
            // only after MACExistInList has set that array.
            if (HexEncoding.CompareByteArrays(obj.m_MACAddress, CurrentMACAddress))
                return true;
            else
                return false;
        }
        /// <summary>
        /// Looks for a MAC Address in this instance of the class XDHSP_GatewayRouterIdentification
        /// </summary>
        private bool MACExistInList()
        {
            // Copies the working MACAddress into the shared static array and then searches the
            // list. It returns true only when an entry matches, and false when the list is null. A
            // null MACAddress throws here, and the AddToList overloads catch and log that.
            CurrentMACAddress = new Byte[MACAddress.Length];
            MACAddress.CopyTo(CurrentMACAddress, 0);

            if (m_ControllerList != null)
            {
                if (m_ControllerList.Find(IsEqualMACAddress) == null)
                    return false;
                else
                    return true;
            }
            else
                return false;
        }


    }
}
