/*
 * Holds one gateway/router identification record as flat fields, plus a list of ControllerInfo
 * snapshots, and converts between attribute ID/value pairs and those fields in both directions.
 * While decoding, MapFromAttributs fills the flat fields one attribute at a time. A
 * controller-type attribute with iIndex above 1, or the end-of-segment marker with iIndex above 1,
 * pushes the gathered values into the list through AddToList, which skips a MAC already listed.
 * While encoding, MapToAttributs first loads the list item at iIndex back into the flat fields and
 * then reads the requested attribute, so the flat fields act as a shared cursor in both
 * directions. JSON covers only the DataMember properties, not the list.
 */
using System.Runtime.Serialization;
using System;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Json;
using System.IO;
using System.Text;
using System.Security.Policy;
using System.Collections;
using System.Runtime.Serialization.Formatters;
using System.Security.Cryptography;
using System.Collections.Generic;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// The DataContract fixes the JSON contract name. Only the properties marked DataMember below
    /// are written or read; the private fields and the controller list are not.
    /// </summary>
    [Serializable()]
    [DataContract(Name = "uDHSP_GatewayRouterIdentification")]
    public class uDHSP_GatewayRouterIdentification : uDHSP
    {
        /// <summary>
        /// Plain snapshot of one controller, with public mutable fields. The list stores these
        /// objects by reference. The build date is kept in its UInt32 form from
        /// DHSP.ConvertDateTimeToZCL, not as a DateTime.
        /// </summary>
        [Serializable()]
        public class ControllerInfo
        {
            public byte m_ControllerType = new byte();
            public UInt16 m_GatewayFWFamilyID = new UInt16();
            public UInt16 m_GatewayVersion = new UInt16();
            public UInt16 m_GatewayFirmwareID = new UInt16();
            /// <summary>
            /// Stored as the converted UInt32. AddToList converts into this form, and
            /// AddToList(ControllerInfo) and MapToAttributs convert back with
            /// DHSP.ConvertToDateTime.
            /// </summary>
            public UInt32 m_GatewayBuildDate = new UInt32();
            public UInt16 m_GatewayBootVersion = new UInt16();
            public UInt16 m_GatewayBootID = new UInt16();
            public UInt16 m_RFFWFamilyID = new UInt16();
            public UInt16 m_RFFirmwareVersion = new UInt16();
            public UInt16 m_RFFirmwareID = new UInt16();
            public UInt16 m_ZigBeeNodeID = new UInt16();
            public Byte[] m_ZigBeeMAC = new Byte[8];                //Network devices MAC Address  
            public Byte m_NetConfig = new Byte();

            public UInt32 m_ServerIP = new UInt32();
            public UInt32 m_DeviceIP = new UInt32();
            public UInt32 m_NetworkGatewayIP = new UInt32();
            public UInt32 m_DeviceNetMask = new UInt32();
            /// <summary>
            /// Has no initializer, so it is null on a freshly created ControllerInfo until
            /// something assigns it.
            /// </summary>
            public string m_ServerName;
            public UInt32 m_LocalDNSIP = new UInt32();
            public UInt32 m_TransactionID;
        };

        /// <summary>
        /// Working record for the controller currently being decoded or encoded. The public
        /// properties below read and write these fields, and AddToList and MapToAttributs copy them
        /// to and from ControllerInfo items.
        /// </summary>
        private byte m_ControllerType = new byte();
        private UInt16 m_GatewayFWFamilyID = new UInt16();
        private UInt16 m_GatewayVersion = new UInt16();
        private UInt16 m_GatewayFirmwareID = new UInt16();
        /// <summary>
        /// Kept as the UInt32 form. The GatewayBuildDate property converts to and from DateTime on
        /// every get and set.
        /// </summary>
        private UInt32 m_GatewayBuildDate = new UInt32();
        private UInt16 m_GatewayBootVersion = new UInt16();
        private UInt16 m_GatewayBootID = new UInt16();
        private UInt16 m_RFFWFamilyID = new UInt16();
        private UInt16 m_RFFirmwareVersion = new UInt16();
        private UInt16 m_RFFirmwareID = new UInt16();
        private UInt16 m_ZigBeeNodeID = new UInt16();
        /// <summary>
        /// The ZIGBEE_MAC decode case stores the received array itself, so this array's length
        /// follows the incoming data. A JSON read skips field initializers, so a payload without
        /// ZigBeeMAC leaves it null.
        /// </summary>
        private byte[] m_ZigBeeMAC = new byte[8];                //Network devices MAC Address  
        private Byte m_NetConfig = new Byte();

        private UInt32 m_ServerIP = new UInt32();
        private UInt32 m_DeviceIP = new UInt32();
        private UInt32 m_NetworkGatewayIP = new UInt32();
        private UInt32 m_DeviceNetMask = new UInt32();
        /// <summary>
        /// A JSON read does not run this initializer either, so ServerName stays null after
        /// ReadObject when the payload has no ServerName member.
        /// </summary>
        private String m_ServerName = string.Empty;

        private UInt32 m_LocalDNSIP = new UInt32();

        /// <summary>
        /// Not a DataMember, so it is left out of JSON. DataContractJsonSerializer does not run the
        /// constructor, so the OnDeserialized callback below creates the list when it is missing,
        /// and the null checks in MACExistInList, GetMessageItemCT and MapToAttributs remain.
        /// </summary>
        private List<ControllerInfo> m_ControllerList;

        /// <summary>
        /// Runs only on instances made by the serializer. Instances built through the constructor
        /// get their list from Init instead.
        /// </summary>
        [OnDeserialized]
        private void OnDeserializedCreateControllerList(StreamingContext context)
        {
            if (this.m_ControllerList == null)
            {
                this.m_ControllerList = new List<ControllerInfo>();
            }
        }

        /// <summary>
        /// After the first member, values count up by one. So GATEWAY_FW_FAMILY_ID is 0x1001 and
        /// LOCAL_DNSIP is 0x1012, making nineteen consecutive IDs before TRANSACTION_ID jumps to
        /// 0xF000.
        /// </summary>
        public enum eGatewayRouterIdentificationAttributes : int
        {
            ESGIP_HUB_ID_CONTROLLERTYPE_TYPE = 0x1000,
            ESGIP_HUB_ID_GATEWAY_FW_FAMILY_ID,
            ESGIP_HUB_ID_GATEWAY_VERSION,
            ESGIP_HUB_ID_GATEWAY_FIRMWARE_ID,
            ESGIP_HUB_ID_GATEWAY_BUILD_DATE,
            ESGIP_HUB_ID_GATEWAY_BOOT_VERSION,
            ESGIP_HUB_ID_GATEWAY_BOOT_ID,
            ESGIP_HUB_ID_RFFW_FAMILY_ID,
            ESGIP_HUB_ID_RF_FIRMWARE_VERSION,
            ESGIP_HUB_ID_RF_FIRMWARE_ID,
            ESGIP_HUB_ID_NODE_ID,
            ESGIP_HUB_ID_ZIGBEE_MAC,
            ESGIP_HUB_ID_NET_CONFIG,
            ESGIP_HUB_ID_SERVER_IP,
            ESGIP_HUB_ID_DEVICE_IP,
            ESGIP_HUB_ID_NETWORK_GATEWAY_IP,
            ESGIP_HUB_ID_DEVICE_NET_MASK,
            ESGIP_HUB_ID_SERVER_NAME,
            ESGIP_HUB_ID_LOCAL_DNSIP,
            /// <summary>
            /// MapFromAttributs decodes this ID before its switch. MapToAttributs has no case for
            /// it, so encoding it falls to the default and returns false.
            /// </summary>
            ESGIP_HUB_ID_TRANSACTION_ID = 0xF000
        }

        /// <summary>
        /// The base class receives the message ID and wireless technology. Init then resets NodeID
        /// and gives the instance an empty controller list.
        /// </summary>
        public uDHSP_GatewayRouterIdentification(eMultiSegmentMessageClass eMessageID, eWirelessTechnology eWTech)
            : base(eMessageID, eWTech)
        {
            Init(eWTech);
        }

        /// <summary>
        /// Writes the DataMember properties through DataContractJsonSerializer and turns the
        /// produced bytes into a string with Encoding.Default. The controller list is not part of
        /// the output. Any failure is rethrown as a new Exception with the original as
        /// InnerException.
        /// </summary>
        public string JsonSerialization()
        {
            string sJson = string.Empty;
            try
            {
                using (MemoryStream stream = new MemoryStream())
                {
                    // Uses the runtime type, so a derived instance is written with its own
                    // contract.
                    DataContractJsonSerializer ser = new DataContractJsonSerializer(this.GetType());
                    ser.WriteObject(stream, this);
                    sJson = Encoding.Default.GetString(stream.ToArray());
                }
            }
            catch (Exception e)
            {
                throw new Exception("uDHSP_GatewayRouterIdentification:JsonSerialization failed: ", e);
            }
            return sJson;
        }

        /// <summary>
        /// Converts the text to bytes with Encoding.Default and reads a new instance from them. A
        /// null jsonString fails on Length, and any failure is wrapped in the same way as in
        /// JsonSerialization.
        /// </summary>
        public static uDHSP_GatewayRouterIdentification JsonDeserialization(string jsonString)
        {
            uDHSP_GatewayRouterIdentification res = null;

            try
            {
                Byte[] buffer = new Byte[jsonString.Length];
                Encoding.Default.GetBytes(jsonString, 0, jsonString.Length, buffer, 0);
                using (MemoryStream stream1 = new MemoryStream(buffer))
                {
                    DataContractJsonSerializer jsonFormatter = new DataContractJsonSerializer(typeof(uDHSP_GatewayRouterIdentification));
                    // The returned object bypasses the constructor and Init. Its controller list
                    // exists only because of the OnDeserialized callback, and it starts empty
                    // because the list is not in the JSON.
                    res = (uDHSP_GatewayRouterIdentification)jsonFormatter.ReadObject(stream1);
                }
            }
            catch (Exception e)
            {
                throw new Exception("uDHSP_GatewayRouterIdentification:JsonDeserialization failed: ", e);
            }
            return res;
        }

        /// <summary>
        /// The read-only wrapper stops callers from adding or removing items, but it still shows
        /// later changes to the list. The ControllerInfo objects it returns are the stored, mutable
        /// instances. Init or OnDeserialized has always set the list by this point.
        /// </summary>
        public IList<ControllerInfo> GetControllerList()
        {
            return this.m_ControllerList.AsReadOnly();
        }

        /// <summary>
        /// Snapshots the current flat fields into a new ControllerInfo and appends it, unless its
        /// MAC is already listed. A duplicate is skipped silently because this overload returns
        /// nothing. Any exception is rethrown wrapped.
        /// </summary>
        public void AddToList()
        {
            try
            {
                ControllerInfo NewControllerInfo = new ControllerInfo();
                NewControllerInfo.m_ControllerType = this.ControllerType;
                NewControllerInfo.m_GatewayFWFamilyID = this.GatewayFWFamilyID;
                NewControllerInfo.m_GatewayVersion = this.GatewayVersion;
                NewControllerInfo.m_GatewayFirmwareID = this.GatewayFirmwareID;
                // Reads the date through the DateTime property and converts it back into the
                // UInt32 form stored in ControllerInfo.
                NewControllerInfo.m_GatewayBuildDate = DHSP.ConvertDateTimeToZCL(this.GatewayBuildDate);
                NewControllerInfo.m_GatewayBootVersion = this.GatewayBootVersion;
                NewControllerInfo.m_GatewayBootID = this.GatewayBootID;
                NewControllerInfo.m_RFFWFamilyID = this.RFFWFamilyID;
                NewControllerInfo.m_RFFirmwareVersion = this.RFFirmwareVersion;
                NewControllerInfo.m_RFFirmwareID = this.RFFirmwareID;
                NewControllerInfo.m_ZigBeeNodeID = this.ZigBeeNodeID;
                // The MAC gets its own array, so later changes to ZigBeeMAC, such as the next
                // decoded controller, do not alter the stored snapshot. A null ZigBeeMAC throws
                // here and is wrapped below.
                NewControllerInfo.m_ZigBeeMAC = new byte[this.ZigBeeMAC.Length];
                this.ZigBeeMAC.CopyTo(NewControllerInfo.m_ZigBeeMAC, 0);
                NewControllerInfo.m_NetConfig = this.NetConfig;
                NewControllerInfo.m_ServerIP = this.ServerIP;
                NewControllerInfo.m_DeviceIP = this.DeviceIP;
                NewControllerInfo.m_NetworkGatewayIP = this.NetworkGatewayIP;
                NewControllerInfo.m_DeviceNetMask = this.DeviceNetMask;
                NewControllerInfo.m_ServerName = this.ServerName;
                NewControllerInfo.m_LocalDNSIP = this.LocalDNSIP;
                // Compares this.ZigBeeMAC, the same bytes just copied, against every stored MAC by
                // content, not by reference.
                if (false == this.MACExistInList())
                {
                    this.m_ControllerList.Add(NewControllerInfo);
                }
            }
            catch (Exception e)
            {
                throw new Exception("uDHSP_GatewayRouterIdentification:AddToList2 failed:", e);
            }
        }

        /// <summary>
        /// Loads the given item into the flat fields, then adds the item reference itself, not a
        /// copy, when its MAC is new. It returns false for a null item or a duplicate MAC. Even
        /// when rejected as a duplicate, the item's values remain in the flat fields.
        /// </summary>
        public bool AddToList(ControllerInfo AnItem)
        {
            bool ret = true;
            try
            {
                if (AnItem == null)
                {
                    ret = false;
                }
                else
                {
                    this.ControllerType = AnItem.m_ControllerType;
                    this.GatewayFWFamilyID = AnItem.m_GatewayFWFamilyID;
                    this.GatewayVersion = AnItem.m_GatewayVersion;
                    this.GatewayFirmwareID = AnItem.m_GatewayFirmwareID;
                    this.GatewayBuildDate = DHSP.ConvertToDateTime(AnItem.m_GatewayBuildDate);
                    this.GatewayBootVersion = AnItem.m_GatewayBootVersion;
                    this.GatewayBootID = AnItem.m_GatewayBootID;
                    this.RFFWFamilyID = AnItem.m_RFFWFamilyID;
                    this.RFFirmwareVersion = AnItem.m_RFFirmwareVersion;
                    this.RFFirmwareID = AnItem.m_RFFirmwareID;
                    this.ZigBeeNodeID = AnItem.m_ZigBeeNodeID;
                    // Copying the array keeps this.ZigBeeMAC from aliasing the array of the item
                    // that is being stored.
                    this.ZigBeeMAC = new byte[AnItem.m_ZigBeeMAC.Length];
                    AnItem.m_ZigBeeMAC.CopyTo(this.ZigBeeMAC, 0);
                    this.NetConfig = AnItem.m_NetConfig;
                    this.ServerIP = AnItem.m_ServerIP;
                    this.DeviceIP = AnItem.m_DeviceIP;
                    this.NetworkGatewayIP = AnItem.m_NetworkGatewayIP;
                    this.DeviceNetMask = AnItem.m_DeviceNetMask;
                    this.ServerName = AnItem.m_ServerName;
                    this.LocalDNSIP = AnItem.m_LocalDNSIP;

                    // MACExistInList reads this.ZigBeeMAC, so the item's MAC has to be loaded into
                    // the flat fields before this check.
                    if (false == this.MACExistInList())
                    {
                        this.m_ControllerList.Add(AnItem);
                    }
                    else
                    {
                        ret = false;
                    }
                }
            }
            catch (Exception e)
            {
                ret = false;
                throw new Exception("DHSP_GatewayRouterIdentification:AddToList1 failed: ", e);
            }
            return ret;
        }

        /// <summary>
        /// Static, so every instance shares it. MACExistInList sets it just before calling Find,
        /// which lets the static predicate IsEqualMACAddress see the MAC it must match.
        /// </summary>
        private static Byte[] CurrentMACAddress;

        /// <summary>
        /// StructuralEqualityComparer compares arrays element by element. Two distinct arrays
        /// holding the same eight bytes are equal, and arrays of different lengths are not.
        /// </summary>
        private static bool IsEqualMACAddress(ControllerInfo obj)
        {
            return System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(obj.m_ZigBeeMAC, CurrentMACAddress);
        }

        /// <summary>
        /// Copies the current MAC into the shared field, then asks Find for the first listed
        /// controller with equal bytes. For example, if the list holds a controller with MAC
        /// 00-00-00-00-00-00-00-01 and ZigBeeMAC has the same bytes, Find returns it and the result
        /// is true. A null list also gives false.
        /// </summary>
        private bool MACExistInList()
        {
            CurrentMACAddress = new byte[this.ZigBeeMAC.Length];
            this.ZigBeeMAC.CopyTo(CurrentMACAddress, 0);
            if (this.m_ControllerList != null)
            {
                if (this.m_ControllerList.Find(IsEqualMACAddress) == null)
                {
                    return false;
                }
                return true;
            }
            return false;
        }

        /// <summary>
        /// Replacing the list discards any controllers collected before, so each call starts an
        /// empty record set.
        /// </summary>
        protected override void Init(eWirelessTechnology eWTech)
        {
            base.Init(eWTech);
            this.NodeID = 0;
            m_ControllerList = new List<ControllerInfo>();
        }

        /// <summary>
        /// Returns all twenty attribute IDs of the enum, sorted by value: 0x1000 through 0x1012,
        /// then 0xF000.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eGatewayRouterIdentificationAttributes temp = new eGatewayRouterIdentificationAttributes();
            return Enum.GetValues(temp.GetType());
        }

        /// <summary>
        /// The result is the controller count, with a minimum of 1. Three stored controllers give
        /// 3. A null or empty list gives 1, so one item is still produced from the flat fields
        /// alone.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            if ((this.m_ControllerList != null) && (this.m_ControllerList.Count > 0))
            {
                return this.m_ControllerList.Count;
            }
            return 1;
        }

        /// <summary>
        /// Decodes one attribute per call into the flat fields. The transaction ID and the
        /// end-of-segment marker are tested before the switch. IDs without a case leave everything
        /// unchanged and return true. A wrong oData type or a conversion failure is rethrown
        /// wrapped, not returned as false.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bRet = true;

            try
            {
                if ((UInt16)eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_TRANSACTION_ID == ID)
                {
                    // oData must be a byte array, or the cast throws and is wrapped below. The
                    // size passed is that of a UInt32, 4 bytes.
                    Byte[] TempData = (Byte[])oData;
                    // The boxed current value goes in by ref, and the decoded value is read back
                    // from the same variable.
                    object dValue = this.TransactionID;
                    DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref dValue);
                    this.TransactionID = Convert.ToUInt32(dValue);
                    bRet = true;
                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    // Stores the last controller; iIndex is 1 here only when the message held none.
                    if (iIndex > 1)
                    {
                        this.AddToList();
                    }
                }
                else
                {
                    switch ((eGatewayRouterIdentificationAttributes)ID)
                    {
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_CONTROLLERTYPE_TYPE:
                            // A controller-type attribute begins the next controller. So when
                            // iIndex is above 1, the values gathered so far are pushed to the list
                            // before this attribute overwrites them.
                            if (iIndex > 1)
                            {
                                this.AddToList();
                            }
                            // The hex text is then parsed by Convert.ToByte as a hexadecimal number.
                            // Only text with a value from 0 to 255 succeeds, and
                            // anything else throws and is wrapped below.
                            string sValue = HexEncoder.ToString((Byte[])oData);
                            this.ControllerType = Convert.ToByte(sValue, 16);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_FW_FAMILY_ID:
                            // C# switch sections share one scope. TempData and dValue, declared
                            // here, are reused by the later cases, and each case assigns them
                            // before use. The size passed for a UInt16 is 2 bytes.
                            Byte[] TempData = (Byte[])oData;
                            object dValue = this.GatewayFWFamilyID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.GatewayFWFamilyID), this.GatewayFWFamilyID.GetType(), ref dValue);
                            this.GatewayFWFamilyID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_VERSION:
                            TempData = (Byte[])oData;
                            dValue = this.GatewayVersion;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.GatewayVersion), this.GatewayVersion.GetType(), ref dValue);
                            this.GatewayVersion = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_FIRMWARE_ID:
                            TempData = (Byte[])oData;
                            dValue = this.GatewayFirmwareID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.GatewayFirmwareID), this.GatewayFirmwareID.GetType(), ref dValue);
                            this.GatewayFirmwareID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BUILD_DATE:
                            TempData = (Byte[])oData;
                            // The date arrives as a 4-byte UInt32. It is converted to DateTime,
                            // and the property setter converts it back to the stored UInt32 form.
                            UInt32 sValue2 = 0;
                            dValue = sValue2;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(sValue2), ((Object)sValue2).GetType(), ref dValue);
                            sValue2 = Convert.ToUInt32(dValue);
                            this.GatewayBuildDate = DHSP.ConvertToDateTime(sValue2);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BOOT_VERSION:
                            TempData = (Byte[])oData;
                            dValue = this.GatewayBootVersion;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.GatewayBootVersion), this.GatewayBootVersion.GetType(), ref dValue);
                            this.GatewayBootVersion = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BOOT_ID:
                            TempData = (Byte[])oData;
                            dValue = this.GatewayBootID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.GatewayBootID), this.GatewayBootID.GetType(), ref dValue);
                            this.GatewayBootID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RFFW_FAMILY_ID:
                            TempData = (Byte[])oData;
                            dValue = this.RFFWFamilyID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.RFFWFamilyID), this.RFFWFamilyID.GetType(), ref dValue);
                            this.RFFWFamilyID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RF_FIRMWARE_VERSION:
                            TempData = (Byte[])oData;
                            dValue = this.RFFirmwareVersion;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.RFFirmwareVersion), this.RFFirmwareVersion.GetType(), ref dValue);
                            this.RFFirmwareVersion = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RF_FIRMWARE_ID:
                            TempData = (Byte[])oData;
                            dValue = this.RFFirmwareID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.RFFirmwareID), this.RFFirmwareID.GetType(), ref dValue);
                            this.RFFirmwareID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NODE_ID:
                            TempData = (Byte[])oData;
                            dValue = this.ZigBeeNodeID;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.ZigBeeNodeID), this.ZigBeeNodeID.GetType(), ref dValue);
                            this.ZigBeeNodeID = Convert.ToUInt16(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_ZIGBEE_MAC:
                            // The array from oData becomes ZigBeeMAC itself, with no copy and no
                            // length check. AddToList copies it when the controller is stored.
                            this.ZigBeeMAC = new byte[8];
                            this.ZigBeeMAC = (Byte[])oData;
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NET_CONFIG:
                            TempData = (Byte[])oData;
                            dValue = this.NetConfig;
                            // NetConfig is a single byte, so the size passed is 1.
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.NetConfig), this.NetConfig.GetType(), ref dValue);
                            this.NetConfig = Convert.ToByte(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_SERVER_IP:
                            TempData = (Byte[])oData;
                            dValue = this.ServerIP;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.ServerIP), this.ServerIP.GetType(), ref dValue);
                            this.ServerIP = Convert.ToUInt32(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_DEVICE_IP:
                            TempData = (Byte[])oData;
                            dValue = this.DeviceIP;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.DeviceIP), this.DeviceIP.GetType(), ref dValue);
                            this.DeviceIP = Convert.ToUInt32(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NETWORK_GATEWAY_IP:
                            TempData = (Byte[])oData;
                            dValue = this.NetworkGatewayIP;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.NetworkGatewayIP), this.NetworkGatewayIP.GetType(), ref dValue);
                            this.NetworkGatewayIP = Convert.ToUInt32(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_DEVICE_NET_MASK:
                            TempData = (Byte[])oData;
                            dValue = this.DeviceNetMask;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.DeviceNetMask), this.DeviceNetMask.GetType(), ref dValue);
                            this.DeviceNetMask = Convert.ToUInt32(dValue);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_SERVER_NAME:
                            TempData = (Byte[])oData;
                            // Every byte of oData is decoded as UTF-8 text.
                            this.ServerName = Encoding.UTF8.GetString(TempData);
                            break;
                        case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_LOCAL_DNSIP:
                            TempData = (Byte[])oData;
                            dValue = this.LocalDNSIP;
                            DeSerialize(ref TempData, System.Runtime.InteropServices.Marshal.SizeOf(this.LocalDNSIP), this.LocalDNSIP.GetType(), ref dValue);
                            this.LocalDNSIP = Convert.ToUInt32(dValue);
                            break;

                    }
                }
            }
            catch (Exception e)
            {
                bRet = false;
                throw new Exception("uDHSP_GatewayRouterIdentification:MapFromAttributs failed: ", e);
            }
            return bRet;
        }

        /// <summary>
        /// Encodes one attribute for the item at iIndex. When iIndex is a valid zero-based
        /// position, that controller is first loaded into the flat fields; for example, with two
        /// stored controllers, iIndex 1 loads the second. Otherwise the flat fields are used as
        /// they stand, which matches the single item that GetMessageItemCT reports for an empty
        /// list. A false return means no value was set.
        /// </summary>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRet = true;

            try
            {
                if ((this.m_ControllerList != null) && (iIndex < this.m_ControllerList.Count))
                {
                    ControllerInfo theItem = this.m_ControllerList[iIndex];
                    this.ControllerType = theItem.m_ControllerType;
                    this.ControllerType = theItem.m_ControllerType;
                    this.GatewayFWFamilyID = theItem.m_GatewayFWFamilyID;
                    this.GatewayVersion = theItem.m_GatewayVersion;
                    this.GatewayFirmwareID = theItem.m_GatewayFirmwareID;
                    this.GatewayBuildDate = DHSP.ConvertToDateTime(theItem.m_GatewayBuildDate);
                    this.GatewayBootVersion = theItem.m_GatewayBootVersion;
                    this.GatewayBootID = theItem.m_GatewayBootID;
                    this.RFFWFamilyID = theItem.m_RFFWFamilyID;
                    this.RFFirmwareVersion = theItem.m_RFFirmwareVersion;
                    this.RFFirmwareID = theItem.m_RFFirmwareID;
                    this.ZigBeeNodeID = theItem.m_ZigBeeNodeID;
                    this.ZigBeeMAC = new byte[theItem.m_ZigBeeMAC.Length];
                    theItem.m_ZigBeeMAC.CopyTo(this.ZigBeeMAC, 0);
                    this.NetConfig = theItem.m_NetConfig;
                    this.ServerIP = theItem.m_ServerIP;
                    this.DeviceIP = theItem.m_DeviceIP;
                    this.NetworkGatewayIP = theItem.m_NetworkGatewayIP;
                    this.DeviceNetMask = theItem.m_DeviceNetMask;
                    this.ServerName = theItem.m_ServerName;
                    this.LocalDNSIP = theItem.m_LocalDNSIP;
                }
                // Each case sets oData to the value and AType to its attribute type. The cases
                // that return false leave both ref arguments untouched.
                switch ((eGatewayRouterIdentificationAttributes)ID)
                {
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_CONTROLLERTYPE_TYPE:
                        oData = this.ControllerType;
                        AType = eAttributeTypes.ZCL_ENUM8_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_FW_FAMILY_ID:
                        oData = this.GatewayFWFamilyID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_VERSION:
                        // The UInt16 is widened to UInt32, and BitConverter emits 4 bytes in
                        // machine byte order. On a little-endian machine, version 0x0102 becomes
                        // {0x02, 0x01, 0x00, 0x00}. The same pattern is used for the boot and RF
                        // firmware versions.
                        oData = BitConverter.GetBytes((UInt32)this.GatewayVersion);
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_FIRMWARE_ID:
                        oData = this.GatewayFirmwareID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BUILD_DATE:
                        // Sent as the UInt32 form of the date, not as a DateTime.
                        oData = DHSP.ConvertDateTimeToZCL(this.GatewayBuildDate);
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BOOT_VERSION:
                        oData = BitConverter.GetBytes((UInt32)this.GatewayBootVersion);
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_GATEWAY_BOOT_ID:
                        oData = this.GatewayBootID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RFFW_FAMILY_ID:
                        oData = this.RFFWFamilyID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RF_FIRMWARE_VERSION:
                        oData = BitConverter.GetBytes((UInt32)this.RFFirmwareVersion);
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_RF_FIRMWARE_ID:
                        oData = this.RFFirmwareID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NODE_ID:
                        oData = this.ZigBeeNodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_ZIGBEE_MAC:
                        // Hands out the MAC array itself, not a copy.
                        oData = this.ZigBeeMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NET_CONFIG:
                        oData = this.NetConfig;
                        AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_SERVER_IP:
                        // A zero address is not encoded. The call returns false instead, and the
                        // same rule holds for the device IP, gateway IP, net mask and local DNS
                        // address.
                        if (this.ServerIP != 0)
                        {
                            oData = this.ServerIP;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_DEVICE_IP:
                        if (this.DeviceIP != 0)
                        {
                            oData = this.DeviceIP;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_NETWORK_GATEWAY_IP:
                        if (this.NetworkGatewayIP != 0)
                        {
                            oData = this.NetworkGatewayIP;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_DEVICE_NET_MASK:
                        if (this.DeviceNetMask != 0)
                        {
                            oData = this.DeviceNetMask;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_SERVER_NAME:
                        // A null or empty name is not encoded and returns false. Otherwise the
                        // name is sent as its UTF-8 bytes.
                        if (!string.IsNullOrEmpty(this.ServerName))
                        {
                            oData = Encoding.UTF8.GetBytes(ServerName);
                            AType = eAttributeTypes.ZCL_CHAR_STRING_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    case eGatewayRouterIdentificationAttributes.ESGIP_HUB_ID_LOCAL_DNSIP:
                        if (this.LocalDNSIP != 0)
                        {
                            oData = this.LocalDNSIP;
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        }
                        else
                            bRet = false;
                        break;
                    // Covers TRANSACTION_ID and any ID outside the enum.
                    default:
                        bRet = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bRet = false;
                throw new Exception("uDHSP_GatewayRouterIdentification:MapToAttributs failed: ", e);
            }
            return bRet;
        }

        /// <summary>
        /// Unlike the other members, this one has no EmitDefaultValue=false, so the JSON always
        /// contains ControllerType, even when it is 0.
        /// </summary>
        [DataMember(Name = "ControllerType")]
        public byte ControllerType
        {
            get { return m_ControllerType; }
            set { m_ControllerType = value; }
        }
        
        /// <summary>
        /// EmitDefaultValue=false leaves this member, and each similarly marked one below, out of
        /// the JSON when it holds its type's default: 0, or null for arrays and strings.
        /// </summary>
        [DataMember(Name = "GatewayFWFamilyID", EmitDefaultValue = false)]
        public UInt16 GatewayFWFamilyID
        {
            get { return m_GatewayFWFamilyID; }
            set { m_GatewayFWFamilyID = value; }
        }

        [DataMember(Name = "GatewayVersion", EmitDefaultValue = false)]
        public UInt16 GatewayVersion
        {
            get { return m_GatewayVersion; }
            set { m_GatewayVersion = value; }
        }

        [DataMember(Name = "GatewayFirmwareID", EmitDefaultValue = false)]
        public UInt16 GatewayFirmwareID
        {
            get { return m_GatewayFirmwareID; }
            set { m_GatewayFirmwareID = value; }
        }

        [DataMember(Name = "GatewayBuildDate", EmitDefaultValue = false)]
        public DateTime GatewayBuildDate
        {
            // Converts the stored UInt32 on every read. Exceptions from the conversion propagate
            // to the caller.
            get { try { return DHSP.ConvertToDateTime(this.m_GatewayBuildDate); } catch (Exception e) { throw e; } }
            // Stores only the converted UInt32, so a DateTime is kept only as precisely as that
            // form allows.
            set { this.m_GatewayBuildDate = DHSP.ConvertDateTimeToZCL(value); }
        }

        [DataMember(Name = "GatewayBootVersion", EmitDefaultValue = false)]
        public UInt16 GatewayBootVersion
        {
            get { return m_GatewayBootVersion; }
            set { m_GatewayBootVersion = value; }
        }

        [DataMember(Name = "GatewayBootID", EmitDefaultValue = false)]
        public UInt16 GatewayBootID
        {
            get { return m_GatewayBootID; }
            set { m_GatewayBootID = value; }
        }

        [DataMember(Name = "RFFWFamilyID", EmitDefaultValue = false)]
        public UInt16 RFFWFamilyID
        {
            get { return m_RFFWFamilyID; }
            set { m_RFFWFamilyID = value; }
        }

        [DataMember(Name = "RFFirmwareVersion", EmitDefaultValue = false)]
        public UInt16 RFFirmwareVersion
        {
            get { return m_RFFirmwareVersion; }
            set { m_RFFirmwareVersion = value; }
        }

        [DataMember(Name = "RFFirmwareID", EmitDefaultValue = false)]
        public UInt16 RFFirmwareID
        {
            get { return m_RFFirmwareID; }
            set { m_RFFirmwareID = value; }
        }

        [DataMember(Name = "ZigBeeNodeID", EmitDefaultValue = false)]
        public UInt16 ZigBeeNodeID
        {
            get { return m_ZigBeeNodeID; }
            set { m_ZigBeeNodeID = value; }
        }

        /// <summary>
        /// Returns and accepts the array itself. A caller that changes its bytes changes this
        /// record, and a null value is stored as it is.
        /// </summary>
        [DataMember(Name = "ZigBeeMAC", EmitDefaultValue = false)]
        public byte[] ZigBeeMAC
        {
            get { return m_ZigBeeMAC; }
            set { m_ZigBeeMAC = value; }
        }

        [DataMember(Name = "NetConfig", EmitDefaultValue = false)]
        public byte NetConfig
        {
            get { return m_NetConfig; }
            set { m_NetConfig = value; }
        }

        [DataMember(Name = "ServerIP", EmitDefaultValue = false)]
        public UInt32 ServerIP
        {
            get { return m_ServerIP; }
            set { m_ServerIP = value; }
        }

        [DataMember(Name = "DeviceIP", EmitDefaultValue = false)]
        public UInt32 DeviceIP
        {
            get { return m_DeviceIP; }
            set { m_DeviceIP = value; }
        }

        [DataMember(Name = "NetworkGatewayIP", EmitDefaultValue = false)]
        public UInt32 NetworkGatewayIP
        {
            get { return m_NetworkGatewayIP; }
            set { m_NetworkGatewayIP = value; }
        }

        [DataMember(Name = "DeviceNetMask", EmitDefaultValue = false)]
        public UInt32 DeviceNetMask
        {
            get { return m_DeviceNetMask; }
            set { m_DeviceNetMask = value; }
        }

        /// <summary>
        /// An empty string is not the default for string, so it is still written to JSON. Only null
        /// is left out.
        /// </summary>
        [DataMember(Name = "ServerName", EmitDefaultValue = false)]
        public string ServerName
        {
            get { return m_ServerName; }
            set { m_ServerName = value; }
        }

        [DataMember(Name = "LocalDNSIP", EmitDefaultValue = false)]
        public UInt32 LocalDNSIP
        {
            get { return m_LocalDNSIP; }
            set { m_LocalDNSIP = value; }
        }

    }
}
