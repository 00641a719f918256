/*
 * Collects Zigbee route rows (device type, node IDs, RSSI and LQI in both directions) from a
 * stream of attributes, and can write them back out. While reading, MapFromAttributs fills a set
 * of scratch fields. The finished row is saved into m_ControllerList when the next row's device
 * type or the end-of-stream attribute arrives. AddToList saves a row, and rows whose NodeID is
 * already listed are skipped. The static CurrentTNodeID passes the NodeID being searched for into
 * the List.Find predicate. When writing, GetMessageItemCT reports the row count, and
 * MapToAttributs loads the row at iIndex into the scratch fields before returning one of them.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_ZigbeeNetworkTopology : XDHSP
    {
        /// <summary>
        /// One route row. Instances passed to the public AddToList are stored by reference, so
        /// later changes to them show in the list.
        /// </summary>
        [Serializable]
        public class ControllerTopologyInfo
        {
            public byte m_ZDeviceType;// 1 for coordinator, 2 for Router and 3 for End Device
            public UInt16 m_NodeID;
            public UInt16 m_ForwardNodeID;
            public byte m_RSSITo;
            public byte m_RSSIFrom;
            public byte m_LQIFrom;
            public byte m_LQITo;
            public ControllerTopologyInfo()
            {
            }
        }    // end nested class ControllerTopologyInfo
        #region enum

        /// <summary>
        /// Attribute IDs for one route row. ESGIP_ROUTE_INFO_NONE has no case in either mapping
        /// method.
        /// </summary>
        public enum eZigbeeNetworkTopologyAttributes
        {
            ESGIP_ROUTE_INFO_DEVICE_TYPE = 0x2200,
            ESGIP_ROUTE_INFO_NODE_ID = 0x2201,
            ESGIP_ROUTE_INFO_FORWARD_NODE_ID = 0x2202,
            ESGIP_ROUTE_INFO_RSSI_TO = 0x2203,
            ESGIP_ROUTE_INFO_RSSI_FROM = 0x2204,
            ESGIP_ROUTE_INFO_LQI_TO = 0x2205, 
            ESGIP_ROUTE_INFO_LQI_FROM = 0x2206,
            ESGIP_ROUTE_INFO_NONE = 0xFFFF
        }

        #endregion enum
        public XDHSP_ZigbeeNetworkTopology(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Saved rows in arrival order, with at most one row per NodeID.
        /// </summary>
        private List<ControllerTopologyInfo> m_ControllerList;

        /// <summary>
        /// Scratch copy of the row being read or written. MapFromAttributs fills it one field at a
        /// time; MapToAttributs loads a stored row into it before picking one value.
        /// </summary>
        private byte m_ZDeviceType;// 1 for coordinator, 2 for Router and 3 for End Device
        private UInt16 m_NodeID;
        private UInt16 m_ForwardNodeID;
        private byte m_RSSITo;
        private byte m_RSSIFrom;
        public byte m_LQIFrom;
        public byte m_LQITo;

        /// <summary>
        /// Static, so every instance shares it. ExistInList writes the NodeID to search for here
        /// just before List.Find calls IsEqualController, which takes only the candidate row.
        /// </summary>
        private static UInt16 CurrentTNodeID;
        protected override Array ClassAttributeEnumType()
        {
            eZigbeeNetworkTopologyAttributes e = eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_DEVICE_TYPE;
            return Enum.GetValues(e.GetType());
        }
        public byte ZDeviceType
        {
            get { return m_ZDeviceType; }
            set { m_ZDeviceType = value; }
        }
        public UInt16 NodeID
        {
            get { return m_NodeID; }
            set { m_NodeID = value; }
        }
        public UInt16 ForwardNodeID
         {
            get { return m_ForwardNodeID; }
            set { m_ForwardNodeID = value; }
        }
        public byte RSSITo
        {
            get { return m_RSSITo; }
            set { m_RSSITo = value; }
        }
        public byte RSSIFrom
        {
            get { return m_RSSIFrom; }
            set { m_RSSIFrom = value; }
        }
        public byte LQITo
        {
            get { return m_LQITo; }
            set { m_LQITo = value; }
        }

        public byte LQIFrom
        {
            get { return m_LQIFrom; }
            set { m_LQIFrom = value; }
        }
        protected override void Init()
        {
            // Init the parent class
            base.Init();

            // Created here, so the list exists once the constructor has run Init.
            m_ControllerList = new List<ControllerTopologyInfo>();
        }
        public IList<ControllerTopologyInfo> GetControllerList()
        {
            // Callers get a read-only wrapper over the live list, so later additions show through
            // it.
            return m_ControllerList.AsReadOnly();
        }
        /// <summary>
        /// Overwrites the scratch fields with ci's values before the duplicate check, because
        /// ExistInList reads NodeID from them. Returns false for null, for a NodeID already listed,
        /// or on an exception.
        /// </summary>
        public bool AddToList(ControllerTopologyInfo ci)
        {
            bool bResult = true;
            try
            {
                if (ci == null)
                {
                    bResult = false;
                }
                else
                {
                    ZDeviceType = ci.m_ZDeviceType;// 1 for coordinator, 2 for Router and 3 for End Device
                    NodeID = ci.m_NodeID;
                    ForwardNodeID = ci.m_ForwardNodeID;
                    RSSIFrom = ci.m_RSSIFrom;
                    RSSITo = ci.m_RSSITo;
                    LQIFrom = ci.m_LQIFrom;
                    LQITo = ci.m_LQITo;
                    if (!ExistInList())
                    {
                        // ci itself is stored, not a copy.
                        m_ControllerList.Add(ci);
                    }
                    else
                    {
                        bResult = false;
                    }
                }
            }
            catch (Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("XDHSP_ZigbeeNetworkTopology - Public Add failed:", ex);
            }
            return bResult;
        }
        private static bool IsEqualController(ControllerTopologyInfo obj)
        {
            // Rows match on NodeID alone; the other fields are not compared.
            if (obj.m_NodeID == CurrentTNodeID)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Example: with rows for NodeIDs 5 and 9 and NodeID set to 9, Find returns the second row
        /// and the result is true.
        /// </summary>
        private bool ExistInList()
        {
            bool bResult = false;
            CurrentTNodeID = NodeID;
            if (m_ControllerList.Find(IsEqualController) == null)
            {
            }
            else
            {
                bResult = true;
            }
            return bResult;
        }
        /// <summary>
        /// Saves the scratch fields as a new row. A NodeID that is already listed is dropped
        /// without any signal, and failures are only logged.
        /// </summary>
        private void AddToList()
        {
            ControllerTopologyInfo c = null;
            try
            {
                c = new ControllerTopologyInfo();
                c.m_ZDeviceType = ZDeviceType;
                c.m_NodeID = NodeID;
                c.m_ForwardNodeID = ForwardNodeID;
                c.m_RSSIFrom = RSSIFrom;
                c.m_RSSITo = RSSITo;
                c.m_LQIFrom = LQIFrom;
                c.m_LQITo = LQITo;

                if (!ExistInList())
                {
                    m_ControllerList.Add(c);
                }
            }
            catch (System.Exception ex)
            {
                m_EventLog.LogError("XDHSP_ZigbeeNetworkTopology:AddToList failed: ", ex);
            }
        }
        /// <summary>
        /// An empty list gives 0, not 1; the value 1 is returned only while the list is null.
        /// </summary>
        protected override int GetMessageItemCT()
        {
            // This allows for num of controller attributes to map to controller array
            if (m_ControllerList != null)
            {
                return m_ControllerList.Count;
            }
            return 1;
        }
        /// <summary>
        /// Each row arrives as a run of attributes that starts with ESGIP_ROUTE_INFO_DEVICE_TYPE,
        /// so that attribute must lead every row. Any field a row does not send keeps the previous
        /// row's value, because the scratch fields are never cleared.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bResult = true;
            try
            {
                // The transaction ID is a global attribute, so it is checked before the ID is cast
                // to the topology enum.
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] dat = (byte[])oData;
                    object datout = TransactionID;
                    // Four bytes are requested, the size of a UInt32.
                    DeSerialize(ref dat, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref datout);
                    TransactionID = Convert.ToUInt32(datout);

                    bResult = true;
                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    // Saves the last row. iIndex is 1 here only when the message held no row.
                    if (iIndex > 1)
                    {
                        AddToList();
                    }
                }
                else
                {
                    eZigbeeNetworkTopologyAttributes e = (eZigbeeNetworkTopologyAttributes)ID;

                    switch (e)
                    {
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_DEVICE_TYPE:
                            //Add the device in the list from here;
                            if (iIndex > 1)
                            {
                                // The first device type, at iIndex 1, has no earlier row to save.
                                // Each later one saves the finished row before its own value
                                // overwrites the scratch device type.
                                AddToList();
                            }
                            // Example: text "02" becomes 2. Text such as "0102" is 258, which
                            // overflows a byte, so it ends in the catch with a false result.
                            string strTemp = HexEncoder.ToString((byte[])oData);
                            // The hex text is read back as a hex number.
                            ZDeviceType = Convert.ToByte(strTemp, 16); // 1 for coordinator, 2 for Router and 3 for End Device
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_NODE_ID:
                            byte[] dat2 = (byte[])oData;
                            object dato2 = NodeID;
                            // Marshal.SizeOf gives 2 for the UInt16 node IDs and 1 for the byte
                            // fields in the cases below.
                            DeSerialize(ref dat2, Marshal.SizeOf(NodeID), NodeID.GetType(), ref dato2);
                            NodeID = Convert.ToUInt16(dato2);
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_FORWARD_NODE_ID:
                            byte[] dat3 = (byte[])oData;
                            object dato3 = ForwardNodeID;
                            DeSerialize(ref dat3, Marshal.SizeOf(ForwardNodeID), ForwardNodeID.GetType(), ref dato3);
                            ForwardNodeID = Convert.ToUInt16(dato3);
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_RSSI_TO:
                            byte[] dat4 = (byte[])oData;
                            object dato4 = RSSITo;
                            DeSerialize(ref dat4, Marshal.SizeOf(RSSITo), RSSITo.GetType(), ref dato4);
                            RSSITo = Convert.ToByte(dato4);
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_RSSI_FROM:
                            byte[] dat5 = (byte[])oData;
                            object dato5 = RSSIFrom;
                            DeSerialize(ref dat5, Marshal.SizeOf(RSSIFrom), RSSIFrom.GetType(), ref dato5);
                            RSSIFrom = Convert.ToByte(dato5);
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_LQI_FROM:
                            byte[] dat6 = (byte[])oData;
                            object dato6 = LQIFrom;
                            DeSerialize(ref dat6, Marshal.SizeOf(LQIFrom), LQIFrom.GetType(), ref dato6);
                            LQIFrom = Convert.ToByte(dato6);
                            break;
                        case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_LQI_TO:
                            byte[] dat7 = (byte[])oData;
                            object dato7 = LQITo;
                            DeSerialize(ref dat7, Marshal.SizeOf(LQITo), LQITo.GetType(), ref dato7);
                            LQITo = Convert.ToByte(dato7);
                            break;
                        // Unknown IDs are skipped and the result stays true.
                        default:
                            break;
                    }
                }
            }
            catch (System.Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("XDHSP_ZigbeeNetworkTopology:MapFromattribute failed: ", ex);
            }
            return bResult;
        }
        /// <summary>
        /// Treats iIndex as a zero-based list position. For a valid index it loads that row into
        /// the scratch fields, then returns the field named by ID with its attribute type.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bResult = true;
            try
            {
                // For an index at or past Count nothing is loaded, and the value comes from
                // whatever the scratch fields already hold. For example, with two rows, iIndex 2
                // skips this block.
                if (m_ControllerList != null && m_ControllerList.Count > iIndex)
                {
                    ControllerTopologyInfo c = m_ControllerList[iIndex];
                    if (c != null)
                    {

                        ZDeviceType = c.m_ZDeviceType;
                        NodeID = c.m_NodeID;
                        ForwardNodeID = c.m_ForwardNodeID;
                        RSSIFrom = c.m_RSSIFrom;
                        RSSITo = c.m_RSSITo;
                        LQIFrom = c.m_LQIFrom;
                        LQITo = c.m_LQITo;
                    }
                    else
                    {
                        // A null row sets false, but the switch below still fills oData from the
                        // scratch fields.
                        bResult = false;
                    }
                }

                eZigbeeNetworkTopologyAttributes e = (eZigbeeNetworkTopologyAttributes)ID;
                switch (e)
                {
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_DEVICE_TYPE:
                        oData = ZDeviceType;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_NODE_ID:
                        oData = NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_FORWARD_NODE_ID:
                        oData = ForwardNodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_RSSI_FROM:
                        oData = RSSIFrom;
                        // All four RSSI and LQI fields are sent with the signed 8-bit tag, while
                        // the device type is sent as unsigned.
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_RSSI_TO:
                        oData = RSSITo;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_LQI_FROM:
                        oData = LQIFrom;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.ESGIP_ROUTE_INFO_LQI_TO:
                        oData = LQITo;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    default:
                        // Unknown IDs return false here, where MapFromAttributs returns true for
                        // them.
                        bResult = false;
                        break;
                }
            }
            catch (System.Exception ex)
            {
                bResult = false;
                m_EventLog.LogError("XDHSP_ZigbeeNetworkTopology:MapToAttributs failed: ", ex);
            }
            return bResult;
        }
    }
}
