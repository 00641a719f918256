/*
 * Collects the route table a gateway returns, one record per controller node, and rebuilds the
 * same attributes from that table. Parsing keeps state: each route attribute lands in a staging
 * property (ZDeviceType through LQITo). The staged values become a record in m_ControllerList when
 * the next device-type attribute or the end-of-stream marker arrives with iIndex above 1. Records
 * are unique by NodeID, checked through ExistInList and a static node ID shared with its Find
 * predicate. On build, GetMessageItemCT reports the list size, and MapToAttributs copies record
 * iIndex back into the staging properties before emitting the requested attribute.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /* when we request for device/route, the gateway will return every lock's 
     * Zigbee deviceType, NodeID, forwardNodeID, CDeviceType, CNodeID, CForwardNodeID,
     * RSSIFrom, RSSITo, LQIFrom, LQITo
     */

    [Serializable]
    public class eDHSP_ZigbeeNetworkTopology: eDHSP
    {

        /// <summary>
        /// Snapshot of one controller's route values. The list keeps the instances it is given, so
        /// changing a record's fields after adding it changes the stored data.
        /// </summary>
        [Serializable]
        public class ControllerTopologyInfo
        {
            public byte m_ZDeviceType;
            public UInt16 m_NodeID;
            public UInt16 m_ForwardNodeID;
            public byte m_RSSITo;
            public byte m_RSSIFrom;
            public byte m_LQIFrom;
            public byte m_LQITo;
           
        } // end class ControllerTopologyInfo

        #region eZigbeeNetworkTopologyAttributes Enum definition
        /// <summary>
        /// Route attribute IDs; OSGIP_ROUTE_INFO_NONE is a sentinel that the parser skips and the
        /// builder answers with false.
        /// </summary>
        public enum eZigbeeNetworkTopologyAttributes
        {
            OSGIP_ROUTE_INFO_DEVICE_TYPE = 0x2200,      //8704
            OSGIP_ROUTE_INFO_NODE_ID = 0x2201,          //8705
            OSGIP_ROUTE_INFO_FORWARD_NODE_ID = 0x2202,  //8706
            OSGIP_ROUTE_INFO_RSSI_TO = 0x2203,          //8707
            OSGIP_ROUTE_INFO_RSSI_FROM = 0x2204,        //8708
            OSGIP_ROUTE_INFO_LQI_TO = 0x2205,           //8709
            OSGIP_ROUTE_INFO_LQI_FROM = 0x2206,         //8710
            OSGIP_ROUTE_INFO_NONE = 0xFFFF
        }
        #endregion
        
        #region protected member Variables
        /// <summary>
        /// Null until Init runs from the constructor. Afterwards only the two AddToList methods add
        /// to it, and both add only non-null records, so Find's predicate never meets null.
        /// </summary>
        private List<ControllerTopologyInfo> m_ControllerList = null;
        

        /// <summary>
        /// Staging values for the record being parsed or built. They are not reset between records,
        /// so an attribute missing from one record keeps the previous record's value.
        /// </summary>
        private Byte m_ZDeviceType;
        private UInt16 m_NodeID;
        private UInt16 m_ForwardNodeID;
        private Byte m_RSSITo;
        private Byte m_RSSIFrom;
        public Byte m_LQIFrom;
        public Byte m_LQITo;

        #endregion
        #region public Properties

        /// <summary>
        /// Returns all eight values of the enum, the NONE sentinel included; DEVICE_TYPE is used
        /// only to obtain the type.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            eZigbeeNetworkTopologyAttributes eEnum =
                eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_DEVICE_TYPE;
            return Enum.GetValues(eEnum.GetType());
        }

        public Byte ZDeviceType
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

        public Byte RSSITo
        {
            get { return m_RSSITo; }
            set { m_RSSITo = value; }
        }

        public Byte RSSIFrom
        {
            get { return m_RSSIFrom; }
            set { m_RSSIFrom = value; }
        }

        public Byte LQITo
        {
            get { return m_LQITo; }
            set { m_LQITo = value; }
        }

        public Byte LQIFrom
        {
            get { return m_LQIFrom; }
            set { m_LQIFrom = value; }
        }

       
        #endregion
        #region Construction
        public eDHSP_ZigbeeNetworkTopology(eMessageClass eMessageID)
            : base(eMessageID)
        {
            this.Init();
            return;
        }
        protected override void Init()
        {
            base.Init();
            m_ControllerList = new List<ControllerTopologyInfo>();
            return;
        }
        #endregion

        #region public methods

        /// <summary>
        /// Returns a read-only wrapper over the live list, so later additions and clears show
        /// through it, while the records inside remain mutable objects.
        /// </summary>
        public IList<ControllerTopologyInfo>  GetControllerList()
        {
            return m_ControllerList.AsReadOnly();
        }

        /// <summary>
        /// After this, GetMessageItemCT returns 0, not 1, since the list still exists.
        /// </summary>
        public void ClearControllerList()
        {
            m_ControllerList.Clear();
        }

        /// <summary>
        /// Adds a record supplied by the caller, returning false for null, a duplicate NodeID or an
        /// exception.
        /// </summary>
        public bool AddToList(ControllerTopologyInfo ci)
        {
            bool bSt = true;
            try
            {
                if (ci == null)
                {
                    bSt = false;
                }
                else
                {
                    // The staging properties are overwritten before the duplicate check because
                    // ExistInList reads this.NodeID. They keep the new values even when the record
                    // is rejected.
                    this.ZDeviceType = ci.m_ZDeviceType;
                    this.NodeID = ci.m_NodeID;
                    this.ForwardNodeID = ci.m_ForwardNodeID;
                    this.RSSIFrom = ci.m_RSSIFrom;
                    this.RSSITo = ci.m_RSSITo;
                    this.LQIFrom = ci.m_LQIFrom;
                    this.LQITo = ci.m_LQITo;

                    // Example: with a record for NodeID 0x1234 already listed, adding another with
                    // m_NodeID 0x1234 returns false and leaves the list unchanged.
                    if (!ExistInList())
                    {
                        m_ControllerList.Add(ci);
                    }
                    else
                    {
                        bSt = false;
                    }
                }
            }
            catch (Exception ex)
            {
                bSt = false;
                m_EventLog.LogError("eDHSP_ZigbeeNetworkTopology - Public Add failed:", ex);
            }
            return bSt;
        }
        /// <summary>
        /// Static, so one value is shared by every instance; ExistInList sets it immediately before
        /// each Find so the predicate can compare against it.
        /// </summary>
        static ushort CurrentTNodeID;
        /// <summary>
        /// Matches on NodeID alone, so two records that differ only in RSSI or LQI count as the
        /// same controller.
        /// </summary>
        private static bool IsEqualController(ControllerTopologyInfo obj)
        {
            if (obj.m_NodeID == CurrentTNodeID)
                return true;
            else
                return false;
        }

        private bool ExistInList()
        {
            CurrentTNodeID = this.NodeID;
            // Find returns the first match or null, so a null result means the node is not listed
            // yet.
            if (m_ControllerList.Find(IsEqualController) == null)
            {
                return false;
            }
            return true;
        }

        #endregion

        #region private member functions

        /// <summary>
        /// Commits the staged values as a new record. A NodeID already in the list is dropped
        /// silently, so the first record for a node wins, and failures are only logged.
        /// </summary>
        private void AddToList()
        {
                   
            ControllerTopologyInfo ci = null;
            try
            {
                ci = new ControllerTopologyInfo();
                /*Add the Control Module information into ControlTopologyInfo  wrapper class fileds */
                 
                ci.m_ZDeviceType = this.ZDeviceType;
                ci.m_NodeID      = this.NodeID;
                ci.m_ForwardNodeID = this.ForwardNodeID;
                ci.m_RSSIFrom      = this.RSSIFrom;
                ci.m_RSSITo        = this.RSSITo;
                ci.m_LQIFrom       = this.LQIFrom;
                ci.m_LQITo         = this.LQITo;
                if (!ExistInList())
                {
                    m_ControllerList.Add(ci);
                }
            }
            catch (Exception ex)
            {
                m_EventLog.LogError("eDHSP_ZigbeeNetworkTopology:AddToList failed: ", ex);
            }

        }

        /// <summary>
        /// An empty list gives 0 items; only a list that was never created falls back to 1.
        /// </summary>
        protected override Int32 GetMessageItemCT()
        {
            if (m_ControllerList != null)
            {
                return m_ControllerList.Count;
            }
            else
            {
                return 1;
            }
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool bSt = true;

            try
            {
                // The transaction-ID attribute is checked first and written to the inherited
                // TransactionID, using as many bytes as Marshal.SizeOf gives for its boxed value.
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    byte[] iData = (byte[])oData;
                    object aTrnsID = TransactionID;
                   
                    DeSerialize(ref iData, Marshal.SizeOf(TransactionID),
                        TransactionID.GetType(), ref aTrnsID);
                    this.TransactionID = Convert.ToUInt32(aTrnsID);

                    bSt = true;

                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    //gateway will send word type attributs, when we receive this attribut, we know we will receive new controller topology information
                    if (iIndex > 1)
                    {
                        // Adds the last staged record; iIndex is 1 here only when the message held
                        // none.
                        this.AddToList();
                    }
                }

                else
                {
                    eZigbeeNetworkTopologyAttributes eAttri = (eZigbeeNetworkTopologyAttributes)ID;

                    switch (eAttri)

                    {
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_DEVICE_TYPE:

                            // A new device type starts the next record, so the values staged so
                            // far are committed first. With iIndex 1 nothing is committed; with
                            // iIndex 2 the record built from the preceding attributes is added
                            // before ZDeviceType is overwritten.
                            if (iIndex > 1)
                            {
                                this.AddToList();
                            }
                            // Parsed from HexEncoder's text form rather than with DeSerialize,
                            // read back as a hex number.
                            string val = eDHSP.HexEncoder.ToString((byte[])oData);
                            // Convert.ToByte with base 16 throws when the text exceeds FF. The
                            // catch then returns false, with the previous record already committed
                            // and ZDeviceType unchanged.
                            this.ZDeviceType = Convert.ToByte(val, 16);
                            break;
                        
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_NODE_ID:
                            byte[] NIDbyteArray = new byte[0];
                            NIDbyteArray = (byte[])oData;
                            object aNodeID = NodeID;
                            // The boxed UInt16 makes Marshal.SizeOf give 2, so two bytes are read.
                            DeSerialize(ref NIDbyteArray, Marshal.SizeOf(NodeID),
                                NodeID.GetType(), ref aNodeID);
                            this.NodeID = Convert.ToUInt16(aNodeID);
                            
                            break;
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_FORWARD_NODE_ID:
                            byte[] FrdNIDbyteArray = new byte[0];
                            FrdNIDbyteArray = (byte[])oData;
                            object aForwardNodeID = ForwardNodeID;
                            DeSerialize(ref FrdNIDbyteArray, Marshal.SizeOf(ForwardNodeID),
                                ForwardNodeID.GetType(), ref aForwardNodeID);
                            this.ForwardNodeID = Convert.ToUInt16(aForwardNodeID);
                            
                            break;
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_RSSI_TO:
                            byte[] RSStobyteArray = new byte[0];
                            RSStobyteArray = (byte[])oData;
                            object aRSSITo = RSSITo;
                            // RSSI and LQI values are single bytes, read through the same
                            // DeSerialize pattern with a length of 1.
                            DeSerialize(ref RSStobyteArray, Marshal.SizeOf(RSSITo),
                                RSSITo.GetType(), ref aRSSITo);
                            this.RSSITo = Convert.ToByte(aRSSITo);
                            break;
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_RSSI_FROM:
                            byte[] RSSIfrombyteArray = new byte[0];
                            RSSIfrombyteArray = (byte[])oData;
                            object aRSSIFrom = RSSIFrom;
                            DeSerialize(ref RSSIfrombyteArray, Marshal.SizeOf(RSSIFrom),
                                RSSIFrom.GetType(), ref aRSSIFrom);
                            this.RSSIFrom = Convert.ToByte(aRSSIFrom);
                            break;
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_LQI_FROM:
                            byte[] LQIfrombyteArray = new byte[0];
                            LQIfrombyteArray = (byte[])oData;
                            object aLQIFrom = LQIFrom;
                            DeSerialize(ref LQIfrombyteArray, Marshal.SizeOf(LQIFrom),
                                LQIFrom.GetType(), ref aLQIFrom);
                            this.LQIFrom = Convert.ToByte(aLQIFrom);
                            break;
                        case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_LQI_TO:
                            byte[] LQItobyteArray = new byte[0];
                            LQItobyteArray = (byte[])oData;
                            object aLQITo = LQITo;
                            DeSerialize(ref LQItobyteArray, Marshal.SizeOf(LQITo),
                            LQITo.GetType(), ref aLQITo);
                            this.LQITo = Convert.ToByte(aLQITo);
                            break;
                        default:
                            // Unknown IDs, the sentinel included, are skipped and still return
                            // true.
                            break;
                    }
                }
            }

            catch (Exception ex)
            {
                // A bad payload ends parsing of that attribute here with false; staged values
                // already set stay in place.
                bSt = false;
                m_EventLog.LogError("eDHSP_ZigbeeNetworkTopology:MapFromattribute failed: ", ex);
            }

            return bSt;
        }

        /// <summary>
        /// iIndex selects the list record to emit, and the ID selects which of its fields goes into
        /// oData.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType,
                                         ushort iIndex)
        {
            bool bSt = true;
            try
            {
                
                // Loads record iIndex into the staging properties. When iIndex is at or past the
                // end, say 3 with three records, nothing is loaded, and the attribute is still
                // built from whatever the staging properties already hold, returning true.
                if ((m_ControllerList != null) && (m_ControllerList.Count > iIndex))
                {
                    ControllerTopologyInfo currentMember = m_ControllerList[iIndex];
                    if (currentMember != null)
                    {
                        this.ZDeviceType = currentMember.m_ZDeviceType;
                        this.NodeID = currentMember.m_NodeID;
                        this.ForwardNodeID = currentMember.m_ForwardNodeID;
                        this.RSSIFrom = currentMember.m_RSSIFrom;
                        this.RSSITo = currentMember.m_RSSITo;
                        this.LQIFrom = currentMember.m_LQIFrom;
                        this.LQITo = currentMember.m_LQITo;
                    }
                    else
                    {
                        // The flag is set to false, but the switch below still fills oData from
                        // the staging values.
                        bSt = false;
                    }
                }
                eZigbeeNetworkTopologyAttributes eAttri = (eZigbeeNetworkTopologyAttributes)ID;

                switch (eAttri)
                {
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_DEVICE_TYPE:
                        oData = ZDeviceType;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_NODE_ID:
                        oData = NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_FORWARD_NODE_ID:
                        oData = ForwardNodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_RSSI_FROM:
                        oData = RSSIFrom;
                        // Stored as an unsigned Byte but tagged INT8S, so a value such as 0xC4 is
                        // 196 here and -60 when read as a signed 8-bit number.
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_RSSI_TO:
                        oData = RSSITo;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_LQI_FROM:
                        oData = LQIFrom;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    case eZigbeeNetworkTopologyAttributes.OSGIP_ROUTE_INFO_LQI_TO:
                        oData = LQITo;
                        AType = eAttributeTypes.ZCL_INT8S_ATTRIBUTE_TYPE;
                        break;
                    default:
                        // IDs outside the seven route attributes, the sentinel included, set no
                        // data and return false.
                        bSt = false;
                        break;
                }
            }

            catch (Exception ex)
            {
                bSt = false;
                m_EventLog.LogError("eDHSP_ZigbeeNetworkTopology:MapToAttributs failed: ", ex);
            }
            return bSt;
        }
        #endregion 
    }
}
