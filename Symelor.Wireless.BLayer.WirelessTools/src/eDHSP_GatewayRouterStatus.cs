/*
 * Holds the status of one or more gateway router controllers and converts it to and from message
 * attributes for the eDHSP base class. Incoming attributes are decoded one at a time by
 * MapFromAttributs into a single set of working fields. A controller-type attribute or the
 * end-of-stream marker saves those fields as a ControllerStatusInfo snapshot in m_ControllerList,
 * skipping any entry whose MAC and node ID are already listed. For output, GetMessageItemCT
 * reports the list size, and MapToAttributs reloads the working fields from the entry at the given
 * index before returning the value and attribute type for one ID. Parsing and encoding share the
 * same working fields and two static search keys, so each overwrites the values the other left
 * behind.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region eDHSP_GatewayRouterStatus

    /// <summary>
    /// Marked serializable, so the controller list, its ControllerStatusInfo entries and the
    /// working fields travel with an instance when it is serialized; the two static search keys
    /// belong to no instance and are not part of that.
    /// </summary>
    [Serializable]
    public class eDHSP_GatewayRouterStatus : eDHSP
    {
        #region eGatewayRouterStatusAttributes Enum
        /// <summary>
        /// Attribute IDs this class reads and writes, 0x2100 through 0x210E with no gaps, fifteen
        /// in all. ClassAttributeEnumType hands every one of them to the base class and both Map
        /// methods switch on them, so a new ID needs a case in each method and a field to hold it.
        /// </summary>
        public enum eGatewayRouterStatusAttributes
        {
            OSGIP_HUB_STATUS_CTRL_TYPE = 0x2100,
            OSGIP_HUB_STATUS_GATEWAY_MAC = 0x2101,
            OSGIP_HUB_STATUS_NODE_ID = 0x2102,
            OSGIP_HUB_STATUS_DIRECT_LOCK = 0x2103,
            OSGIP_HUB_STATUS_JOIN_COUNT = 0x2104,
            OSGIP_HUB_STATUS_UNJOIN_COUNT = 0x2105,
            OSGIP_HUB_STATUS_UPTIME = 0x2106,
            OSGIP_HUB_STATUS_TOTAL_LOCK = 0x2107,
            OSGIP_HUB_STATUS_ZIGBEE = 0x2108,
            OSGIP_HUB_STATUS_DST_YEAR = 0x2109,
            OSGIP_HUB_STATUS_DST_START = 0x210A,
            OSGIP_HUB_STATUS_DST_END = 0x210B,
            OSGIP_HUB_STATUS_ZONE_NAME = 0x210C,
            OSGIP_HUB_STATUS_DST_DSTOFFSET = 0x210D,
            OSGIP_HUB_STATUS_JOIN_BUTTON_STATE = 0x210E,
        };
        #endregion


        #region eGatewayStateFlag Enum
        /// <summary>
        /// Bit masks over the gateway state byte held in m_GatewayState and read through
        /// GatewayStateFlag; only the two lowest bits have a meaning here, the rest are named by
        /// their value. The enum has no Flags attribute, so a combined state such as 0x03
        /// (commissioned with join button enabled) has no member of its own and must be tested with
        /// a bitwise AND.
        /// </summary>
        public enum eGatewayStateFlag
        {
            OSGIP_HUB_STATE_COMMISSIONED = 0x01,
            OSGIP_HUB_STATE_JOIN_BUTTON_ENABLE = 0x02,
            OSGIP_HUB_STATE_0x04 = 0x04,
            OSGIP_HUB_STATE_0x08 = 0x08,
            OSGIP_HUB_STATE_0x10 = 0x10,
            OSGIP_HUB_STATE_0x20 = 0x20,
            OSGIP_HUB_STATE_0x40 = 0x40,
            OSGIP_HUB_STATE_0x80 = 0x80,
        }
        #endregion

        #region eZigbeeNetworkStatus Enum
        /// <summary>
        /// Filled from the one-byte ZIGBEE attribute by a plain cast, so any byte value is
        /// accepted, including combinations such as 0x05 (up with join on) that match no member.
        /// </summary>
        public enum eZigbeeNetworkStatus
        {
            OSGIP_ZIGBEE_NO_NETWORK = 0x00,
            OSGIP_ZIGBEE_UP = 0x01,
            OSGIP_ZIGBEE_DOWN = 0x02,
            OSGIP_ZIGBEE_JOIN_ON = 0x04,
        };
        #endregion

        /// <summary>
        /// Snapshot of one controller's status. The list stores these objects themselves, so an
        /// instance passed to the public AddToList or read back through GetControllerList is still
        /// shared with the list, and changing it changes the listed entry.
        /// </summary>
        [Serializable]
        public class ControllerStatusInfo
        {
            //These definition match one to one definition of controller status
            public byte m_ControlerType;                    //The Gateway Router Controller type
            public ushort m_NodeID;                         //The Gateway Router Node ID
            public byte m_LockCount;                        //The lock count
            public ushort m_JoinCount;                      //The join count
            public ushort m_UnjoinCount;                    //The unjoin count
            public UInt32 m_ControllerUpTime;               //The controller uptime
            public byte m_TotalLockCount;                   //The total lock count
            public eZigbeeNetworkStatus m_ZigBeeState;      //ZigBee State
            public byte m_ByteZigBeeState;                  //Indications: 1-Gateway has network indication on, 2-Edlink indication
            public ushort m_DSTYear;                        //Indicate the transition year.
            public UInt32 m_DSTStart;                       //Indicate the beginning period
            public UInt32 m_DSTEnd;                         //Indicate the ending period
            public byte[] m_ZoneName;                       //Local time zone abbreviation.
            public int m_DSTOffset;                         //Local time zone offset, in minutes, for the transition period.
            public byte m_GatewayState;
            /// <summary>
            /// Starts as six zero bytes; the public AddToList copies whatever length this array
            /// has, and a null array makes that call fail and return false.
            /// </summary>
            public byte[] m_StatusGatewayMAC = new byte[6]; //The Gateway Router MAC address
        }

        /// <summary>
        /// Init runs after the base constructor, so m_ControllerList exists before any attribute is
        /// mapped in either direction.
        /// </summary>
        public eDHSP_GatewayRouterStatus(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        #region Class Methods
        protected override void Init()
        {
            base.Init();
            // A fresh empty list each time Init runs, so calling Init again drops every controller
            // gathered so far.
            m_ControllerList = new List<ControllerStatusInfo>();
        }

        /// <summary>
        /// Return the controller List
        /// </summary>
        /// <returns></returns>
        public System.Collections.Generic.IList<ControllerStatusInfo> GetControllerList()
        {
            // The wrapper blocks adding or removing entries through it, but the
            // ControllerStatusInfo objects inside are the same mutable instances the list holds,
            // and later additions to the list show through it.
            return m_ControllerList.AsReadOnly();
        }
        #endregion Class Methods

        #region Local Class Methods
        /// <summary>
        /// Add the controller status to the list of controllers
        /// </summary>
        /// <param name="ci"></param>
        /// <returns></returns>
        public bool AddToList(ControllerStatusInfo ci)
        {
            bool bRtn = true;
            try
            {
                if (null != ci)
                {
                    // The entry's values are loaded into the working fields first because
                    // ExistInList searches on StatusGatewayMAC and NodeID. These fields keep the
                    // new values even when the entry proves to be a duplicate and is not added.
                    ControlerType = ci.m_ControlerType;
                    ControllerUpTime = ci.m_ControllerUpTime;
                    NodeID = ci.m_NodeID;
                    JoinCount = ci.m_JoinCount;
                    LockCount = ci.m_LockCount;
                    // The MAC is copied into a new array so the working field does not share ci's
                    // array; ZoneName below is shared by reference instead.
                    StatusGatewayMAC = new byte[ci.m_StatusGatewayMAC.Length];
                    ci.m_StatusGatewayMAC.CopyTo(StatusGatewayMAC, 0);
                    TotalLockCount = ci.m_TotalLockCount;
                    UnjoinCount = ci.m_UnjoinCount;
                    ZigBeeState = ci.m_ZigBeeState;
                    ByteZigBeeState = ci.m_ByteZigBeeState;
                    DSTYear = ci.m_DSTYear;
                    DSTStart = ci.m_DSTStart;
                    DSTEnd = ci.m_DSTEnd;
                    ZoneName = ci.m_ZoneName;
                    TransitionDSTOffset = ci.m_DSTOffset;
                    m_GatewayState = ci.m_GatewayState;
                    if (false == ExistInList())
                    {
                        // ci itself is stored, not a copy, so later changes made through the
                        // caller's reference show in the list.
                        m_ControllerList.Add(ci);
                    }
                    else
                    {
                        // Same MAC and node ID already listed: nothing is added and false tells
                        // the caller so.
                        bRtn = false;
                    }
                }
                else
                {
                    bRtn = false;
                }
            }
            catch (Exception e)
            {
                // Any failure, such as a null m_StatusGatewayMAC in ci, lands here before the list
                // is touched and returns false.
                bRtn = false;
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:AddToList1 failed:", e);
            }
            return bRtn;
        }


        /// <summary>
        /// Sets Current information about the DST transition.
        /// </summary>
        /// <param name="transYear"></param>
        /// <param name="transStart"></param>
        /// <param name="transEnd"></param>
        /// <param name="zoneName"></param>
        public void SetDSTTransitionInfo(ushort transYear, UInt32 transStart, UInt32 transEnd, String zoneName)
        {
            // These write the same working DST fields used for parsing and encoding, so the next
            // MapToAttributs call with an index inside the list replaces them with that entry's
            // values.
            m_DSTYear = transYear;
            m_DSTStart = transStart;
            m_DSTEnd = transEnd;

            //Convert the zone name
            byte[] bZName = new byte[zoneName.Length * 2];
            // Copies the raw UTF-16 code units, two bytes per character in the machine's byte
            // order, with no terminator: "EST" gives six bytes. A null zoneName throws on its
            // Length before this point, leaving the three DST values already stored.
            Buffer.BlockCopy(zoneName.ToCharArray(), 0, bZName, 0, bZName.Length);
            m_ZoneName = bZName;
        }

        #endregion Local Class Methods

        #region Overrides
        /// <summary>
        /// Returns the values of the attribute enumeration of this class
        /// </summary>
        /// <returns></returns>
        protected override Array ClassAttributeEnumType()
        {
            // The base class receives every value of eGatewayRouterStatusAttributes from this
            // call.
            return Enum.GetValues(typeof(eGatewayRouterStatusAttributes));
        }

        /// <summary>
        /// Defines the list iteration count when create messages from list of items
        /// </summary>
        /// <returns></returns>
        protected override int GetMessageItemCT()
        {
            // Init creates the list, so normally this returns its Count; an empty list gives 0
            // items. The fallback of 1 is used only when the list does not exist.
            if (null != m_ControllerList)
            {
                return (m_ControllerList.Count);
            }
            else
            {
                //Gateway has one instance
                return (1);
            }
        }

        /// <summary>
        /// Convert the GatewayRouter Status attribute to message objects
        /// </summary>
        /// <param name="ID"></param>
        /// <param name="oData"></param>
        /// <returns></returns>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool bRtn = true;
            String sDebug = String.Empty;
            try
            {
                if (ID == (UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID)
                {
                    //Handle Transaction ID
                    sDebug = "ESGIP_TRANS_ID";
                    byte[] bResults = (byte[])oData;   //serialized object
                    object oTransactionID = TransactionID;
                    // Marshal.SizeOf of the boxed UInt32 gives 4, so four bytes are decoded; the
                    // current TransactionID only supplies the type and starting value for
                    // DeSerialize.
                    DeSerialize(ref bResults, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransactionID);
                    TransactionID = Convert.ToUInt32(oTransactionID); //cast as the appropriate type
                    bRtn = true;
                }
                else if ((ushort)eGlobalAttributes.ESGIP_MSG_EOS == ID)
                {
                    // The end-of-stream marker carries no value of its own. Without this step the
                    // last controller of a message would never reach the list, because otherwise
                    // only the next CTRL_TYPE saves the block before it.
                    sDebug = "ESGIP_MSG_EOS";

                    //Put it on the end of the list
                    if (iIndex > 1)
                    {
                        // End of stream: saves the fields gathered for the last controller block.
                        // The index is 1 here only when the message held no controller.
                        AddToList();
                    }
                }
                else
                {

                    //No - look for controller specific status information,
                    //def items that are near the other generic data

                    //Bus dependant if bound, initialize into controller list
                    switch ((eGatewayRouterStatusAttributes)ID)
                    {
                        // CTRL_TYPE opens each controller block and so must come first in every
                        // block. When iIndex is above 1, the fields gathered so far belong to the
                        // previous controller and are saved before this block starts overwriting
                        // them. The working fields are not cleared between blocks, so an attribute
                        // a block leaves out keeps the previous controller's value.
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_CTRL_TYPE:
                            sDebug = "OSGIP_HUB_STATUS_CTRL_TYPE";
                            if (iIndex > 1)
                            {
                                AddToList();
                            }
                            // The attribute bytes are turned into text by HexEncoder and parsed as
                            // base 16, so the text must fit one byte: "1A" gives 26, while
                            // anything above "FF" makes Convert.ToByte throw and the call return
                            // false.
                            String sResults = eDHSP.HexEncoder.ToString((Byte[])oData);
                            ControlerType = Convert.ToByte(sResults, 16);
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_GATEWAY_MAC:
                            sDebug = "OSGIP_HUB_STATUS_GATEWAY_MAC";
                            // The received array is kept as is, with its own length. The private
                            // AddToList later copies it into a six-byte array, which throws if it
                            // is null or longer than six bytes; a shorter one leaves trailing
                            // zeros.
                            StatusGatewayMAC = (Byte[])oData;
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_NODE_ID:
                            sDebug = "OSGIP_HUB_STATUS_NODE_ID";
                            byte[] bResults = (byte[])oData;   //serialized object
                            object oNodeID = NodeID;
                            // Marshal.SizeOf of the boxed UInt16 gives 2, so two bytes are
                            // decoded. The same pattern below decodes 1 byte for byte fields and 4
                            // for UInt32 and int fields.
                            DeSerialize(ref bResults, Marshal.SizeOf(NodeID), NodeID.GetType(), ref oNodeID);
                            NodeID = Convert.ToUInt16(oNodeID); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DIRECT_LOCK:
                            sDebug = "OSGIP_HUB_STATUS_DIRECT_LOCK";
                            byte[] bResults1 = (byte[])oData;   //serialized object
                            object oLockCount = LockCount;
                            DeSerialize(ref bResults1, Marshal.SizeOf(LockCount), LockCount.GetType(), ref oLockCount);
                            LockCount = Convert.ToByte(oLockCount); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_JOIN_COUNT:
                            sDebug = "OSGIP_HUB_STATUS_JOIN_COUNT";
                            byte[] bResults2 = (byte[])oData;   //serialized object
                            object oJoinCount = JoinCount;
                            int iSize = Marshal.SizeOf(JoinCount);
                            DeSerialize(ref bResults2, iSize, JoinCount.GetType(), ref oJoinCount);
                            JoinCount = Convert.ToUInt16(oJoinCount); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_UNJOIN_COUNT:
                            sDebug = "OSGIP_HUB_STATUS_UNJOIN_COUNT";
                            byte[] bResults3 = (byte[])oData;   //serialized object
                            object oUnjoinCount = UnjoinCount;
                            DeSerialize(ref bResults3, Marshal.SizeOf(UnjoinCount), UnjoinCount.GetType(), ref oUnjoinCount);
                            UnjoinCount = Convert.ToUInt16(oUnjoinCount); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_UPTIME:
                            sDebug = "OSGIP_HUB_STATUS_UPTIME";
                            byte[] bResults4 = (byte[])oData;   //serialized object
                            object oControllerUpTime = ControllerUpTime;

                            DeSerialize(ref bResults4, Marshal.SizeOf(ControllerUpTime), ControllerUpTime.GetType(), ref oControllerUpTime);
                            ControllerUpTime = Convert.ToUInt32(oControllerUpTime); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_TOTAL_LOCK:
                            sDebug = "OSGIP_HUB_STATUS_TOTAL_LOCK";
                            byte[] bResults5 = (byte[])oData;   //serialized object
                            object oTotalLockCount = TotalLockCount;
                            DeSerialize(ref bResults5, Marshal.SizeOf(TotalLockCount), TotalLockCount.GetType(), ref oTotalLockCount);
                            TotalLockCount = Convert.ToByte(oTotalLockCount); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_ZIGBEE:
                            sDebug = "OSGIP_HUB_STATUS_ZIGBEE";
                            byte[] bResults6 = (byte[])oData;   //serialized object
                            // A one-byte payload is also kept raw in ByteZigBeeState; a payload of
                            // any other length leaves that field at its earlier value.
                            if (bResults6.Length == 1)
                            {
                                ByteZigBeeState = bResults6[0];
                            }
                            // TotalLockCount only supplies a one-byte size, type and starting
                            // value for DeSerialize; its own value is not changed. The decoded
                            // byte is then cast to the enum, so 0x01 gives OSGIP_ZIGBEE_UP.
                            object oZigBeeState = TotalLockCount;
                            DeSerialize(ref bResults6, Marshal.SizeOf(TotalLockCount), TotalLockCount.GetType(), ref oZigBeeState);
                            ZigBeeState = (eZigbeeNetworkStatus)Convert.ToByte(oZigBeeState); //cast as the appropriate type
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_YEAR:
                            byte[] bResults7 = (byte[])oData;   //serialized object
                            // The year is decoded as a two-byte UInt16 straight into the backing
                            // field; the DST start and end below take four bytes each as UInt32.
                            object oDSTYear = m_DSTYear;
                            DeSerialize(ref bResults7, Marshal.SizeOf(m_DSTYear), m_DSTYear.GetType(), ref oDSTYear);
                            m_DSTYear = Convert.ToUInt16(oDSTYear); //cast as the appropriate type
                            bRtn = true;
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_START:
                            byte[] bResults8 = (byte[])oData;   //serialized object
                            object oDSTStart = m_DSTStart;

                            DeSerialize(ref bResults8, Marshal.SizeOf(m_DSTStart), m_DSTStart.GetType(), ref oDSTStart);
                            m_DSTStart = Convert.ToUInt32(oDSTStart); //cast as the appropriate type
                            bRtn = true;
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_END:
                            byte[] bResults9 = (byte[])oData;   //serialized object
                            object oDSTEnd = m_DSTEnd;

                            DeSerialize(ref bResults9, Marshal.SizeOf(m_DSTEnd), m_DSTEnd.GetType(), ref oDSTEnd);
                            m_DSTEnd = Convert.ToUInt32(oDSTEnd); //cast as the appropriate type
                            bRtn = true;
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_ZONE_NAME:
                            //The resolver will not feed into this section
                            byte[] bResults10 = (byte[])oData;
                            // The zone name bytes are stored by reference with no length check or
                            // conversion; SetDSTTransitionInfo is the other code that writes this
                            // field.
                            m_ZoneName = bResults10;
                            bRtn = true;
                            break;

                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_DSTOFFSET:
                            byte[] bResults11 = (byte[])oData;   //serialized object
                            object oTransitionDSTOffset = m_TransitionDSTOffset;
                            // Decoded as a signed four-byte Int32, so a negative offset is kept
                            // and MapToAttributs sends it back under the signed INT32S type.
                            DeSerialize(ref bResults11, Marshal.SizeOf(m_TransitionDSTOffset), m_TransitionDSTOffset.GetType(), ref oTransitionDSTOffset);
                            m_TransitionDSTOffset = Convert.ToInt32(oTransitionDSTOffset); //cast as the appropriate type
                            bRtn = true;
                            break;
                        case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_JOIN_BUTTON_STATE:
                            sDebug = "OSGIP_HUB_STATUS_JOIN_BUTTON_STATE";
                            byte[] bResults12 = (byte[])oData;   //serialized object
                            object oGatewayState = m_GatewayState;
                            // This byte replaces the initial 0xFF of m_GatewayState that
                            // GatewayStateFlag reads.
                            DeSerialize(ref bResults12, Marshal.SizeOf(m_GatewayState), m_GatewayState.GetType(), ref oGatewayState);
                            m_GatewayState = Convert.ToByte(oGatewayState); //cast as the appropriate type
                            break;
                        // IDs that match no case are ignored and the call still returns true.
                        default:
                            break;
                    }
                }


            }
            catch (Exception e)
            {
                bRtn = false;
                // sDebug holds the name of the attribute being handled when the exception was
                // thrown, if that case set one.
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:MapFromattribute failed for : " + sDebug + " " , e);
            }
            return bRtn;
        }

        /// <summary>
        /// Convert the Gateway Router Status information
        /// </summary>
        /// <param name="ID"></param>
        /// <param name="oData"></param>
        /// <returns></returns>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRtn = true;
            // When iIndex names a list entry, that controller's values are loaded into the working
            // fields first, so every attribute of one message item comes from the same controller:
            // with two entries, iIndex 1 loads the second. An index past the end, including any
            // index on an empty list, leaves the working fields as they are and their current
            // values are sent.
            try
            {
                //Architecture requires a message for each match
                //so, initialize the first index
                if ((null != m_ControllerList) && (m_ControllerList.Count > iIndex))
                {
                    //For specific items
                    ControllerStatusInfo eGRInfo = m_ControllerList[iIndex];

                    //From the above struct go through all the values...
                    ControlerType = eGRInfo.m_ControlerType;
                    ControllerUpTime = eGRInfo.m_ControllerUpTime;
                    NodeID = eGRInfo.m_NodeID;
                    JoinCount = eGRInfo.m_JoinCount;
                    LockCount = eGRInfo.m_LockCount;
                    // The MAC is copied so the working field does not share the list entry's
                    // array; ZoneName on the next lines is shared by reference.
                    StatusGatewayMAC = new byte[eGRInfo.m_StatusGatewayMAC.Length];
                    eGRInfo.m_StatusGatewayMAC.CopyTo(StatusGatewayMAC, 0);
                    TotalLockCount = eGRInfo.m_TotalLockCount;
                    UnjoinCount = eGRInfo.m_UnjoinCount;
                    ZigBeeState = eGRInfo.m_ZigBeeState;
                    ByteZigBeeState = eGRInfo.m_ByteZigBeeState;
                    DSTYear = eGRInfo.m_DSTYear;
                    DSTStart = eGRInfo.m_DSTStart;
                    DSTEnd = eGRInfo.m_DSTEnd;
                    ZoneName = eGRInfo.m_ZoneName;
                    TransitionDSTOffset = eGRInfo.m_DSTOffset;
                    m_GatewayState = eGRInfo.m_GatewayState;
                }

                // Every member of eGatewayRouterStatusAttributes has a case below, so only IDs
                // outside the enum reach default and return false.
                eGatewayRouterStatusAttributes eAttrID = (eGatewayRouterStatusAttributes)ID;
                switch (eAttrID)
                {

                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_CTRL_TYPE:
                        oData = ControlerType;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_GATEWAY_MAC:
                        oData = StatusGatewayMAC;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_NODE_ID:
                        oData = NodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DIRECT_LOCK:
                        oData = LockCount;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_JOIN_COUNT:
                        oData = JoinCount;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_UNJOIN_COUNT:
                        oData = UnjoinCount;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_UPTIME:
                        oData = ControllerUpTime;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_TOTAL_LOCK:
                        oData = TotalLockCount;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_ZIGBEE:
                        // The enum is sent as its byte value under an 8-bit bitmap type.
                        oData = Convert.ToByte(ZigBeeState);
                        AType = eAttributeTypes.ZCL_BITMAP8_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_YEAR:
                        oData = m_DSTYear;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_START:
                        oData = m_DSTStart;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_END:
                        oData = m_DSTEnd;
                        AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_ZONE_NAME:
                        // May be null when no zone name was ever set; entries built by the private
                        // AddToList hold a single zero byte instead of null.
                        oData = m_ZoneName;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_DST_DSTOFFSET:
                        oData = m_TransitionDSTOffset;
                        AType = eAttributeTypes.ZCL_INT32S_ATTRIBUTE_TYPE;
                        break;
                    case eGatewayRouterStatusAttributes.OSGIP_HUB_STATUS_JOIN_BUTTON_STATE:
                        // Read through the get-only GatewayState property, which returns
                        // m_GatewayState; this is 0xFF until a state has been set.
                        oData = GatewayState;
                        AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                        break;
                    default:
                        bRtn = false;
                        break;
                }
            }
            catch (Exception e)
            {
                bRtn = false;
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:MapToAttribute failed: ", e);
            }
            return bRtn;
        }
        #endregion

        #region Local Properties

        /// <summary>
        /// Search keys for IsEqualController, which List.Find calls with only the list item. Being
        /// static, they are shared by every instance, so ExistInList must set them and run its
        /// search with no other ExistInList call in between.
        /// </summary>
        static byte[] CurrentGatewayMAC = new byte[6];
        static UInt16 CurrentNodeID = 0;

        /// <summary>
        /// Message attribute test, determines match
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        private static bool IsEqualController(eDHSP_GatewayRouterStatus.ControllerStatusInfo obj)
        {
            // A match needs both the MAC bytes, compared by M_eDHSP.CompArrays, and the node ID to
            // agree; the same MAC with another node ID counts as a different controller.
            if (M_eDHSP.CompArrays(obj.m_StatusGatewayMAC, CurrentGatewayMAC)
                && (obj.m_NodeID == CurrentNodeID))
            {
                return (true);
            }
            return (false);
        }

        /// <summary>
        /// Indicates if controller in the list already
        /// </summary>
        /// <returns></returns>
        private bool ExistInList()
        {
            //Set the sarch critieria
            CurrentGatewayMAC = StatusGatewayMAC;
            // The MAC key is the working array itself, not a copy.
            CurrentNodeID = NodeID;

            // Find returns the first matching entry, or null when none matches.
            ControllerStatusInfo csiInfo = m_ControllerList.Find(IsEqualController);

            if (null == csiInfo)
            {
                return (false);
            }

            return (true);
        }

        /// <summary>
        /// A device response is a unique set of devices, composed as list items for
        /// respective messages sent to the external network
        /// </summary>
        private void AddToList()
        {
            ControllerStatusInfo pResponseInfo = null;

            try
            {
                //Advance to NextItem
                pResponseInfo = new ControllerStatusInfo();

                // Every value comes from the working fields filled by MapFromAttributs, so this
                // must run after the last attribute of a block and before the next block starts
                // overwriting them.
                pResponseInfo.m_ControlerType = ControlerType;
                pResponseInfo.m_ControllerUpTime = ControllerUpTime;
                pResponseInfo.m_NodeID = NodeID;
                pResponseInfo.m_JoinCount = JoinCount;
                pResponseInfo.m_LockCount = LockCount;
                // A fixed six-byte array: a StatusGatewayMAC that is null or longer than six bytes
                // makes the copy throw, and the block is logged and dropped; a shorter one leaves
                // trailing zeros.
                pResponseInfo.m_StatusGatewayMAC = new byte[6];//setup
                StatusGatewayMAC.CopyTo(pResponseInfo.m_StatusGatewayMAC, 0);//adapt to new Gateway
                pResponseInfo.m_TotalLockCount = TotalLockCount;
                pResponseInfo.m_UnjoinCount = UnjoinCount;
                pResponseInfo.m_ZigBeeState = ZigBeeState;
                pResponseInfo.m_ByteZigBeeState = ByteZigBeeState;
                pResponseInfo.m_DSTYear = DSTYear;
                pResponseInfo.m_DSTStart = DSTStart;
                pResponseInfo.m_DSTEnd = DSTEnd;
                pResponseInfo.m_GatewayState = GatewayState;
                pResponseInfo.m_DSTOffset = TransitionDSTOffset;


                //Copy the zone name
                if (false == object.Equals(ZoneName, null))
                {
                    // The zone name is copied so the entry does not share the working array; with
                    // no zone name the entry gets a single zero byte rather than null.
                    pResponseInfo.m_ZoneName = new byte[ZoneName.Length];
                    ZoneName.CopyTo(pResponseInfo.m_ZoneName, 0);
                }
                else
                {
                    pResponseInfo.m_ZoneName = new byte[1];
                    pResponseInfo.m_ZoneName[0] = (byte)0;
                }

                //Check to make sure its not already listed
                if (false == ExistInList())
                {
                    // A block whose MAC and node ID are already listed is dropped without notice,
                    // since this overload returns nothing.
                    m_ControllerList.Add(pResponseInfo);
                }
            }
            catch (Exception e)
            {
                m_EventLog.LogError("eDHSP_GatewayRouterStatus:AddToList2 failed: ", e);
            }

        }
        #endregion Local Properties


        #region Message Attributes
        /// <summary>
        /// Backing array for StatusGatewayMAC: six zero bytes until a MAC attribute or a list entry
        /// replaces it, after which it takes the length of whatever array was assigned.
        /// </summary>
        byte[] m_StatusGatewayMAC = new byte[6];    //The Gateway Router MAC address
        #endregion

        #region Message Properties

        private byte ControlerType
        {
            get
            {
                return (m_ControlerType);
            }
            set
            {
                m_ControlerType = value;
            }
        }

        private byte[] StatusGatewayMAC
        {
            get
            {
                return (m_StatusGatewayMAC);
            }
            set
            {
                m_StatusGatewayMAC = value;
            }
        }

        private UInt16 NodeID
        {
            get
            {
                return (m_NodeID);
            }
            set
            {
                m_NodeID = value;
            }
        }

        private byte LockCount
        {
            get
            {
                return (m_LockCount);
            }
            set
            {
                m_LockCount = value;
            }
        }

        private UInt16 JoinCount
        {
            get
            {
                return (m_JoinCount);
            }
            set
            {
                m_JoinCount = value;
            }
        }

        private UInt16 UnjoinCount
        {
            get
            {
                return (m_UnjoinCount);
            }
            set
            {
                m_UnjoinCount = value;
            }
        }

        private UInt32 ControllerUpTime
        {
            get
            {
                return (m_ControllerUpTime);
            }
            set
            {
                m_ControllerUpTime = value;
            }
        }

        private byte TotalLockCount
        {
            get
            {
                return (m_TotalLockCount);
            }
            set
            {
                m_TotalLockCount = value;
            }
        }

        private eZigbeeNetworkStatus ZigBeeState
        {
            get
            {
                return (m_ZigBeeState);
            }
            set
            {
                m_ZigBeeState = value;
            }
        }

        private byte ByteZigBeeState
        {
            get
            {
                return (m_ByteZigBeeState);
            }
            set
            {
                m_ByteZigBeeState = value;
            }
        }

        /// <summary>
        /// The public DST properties read and write the same working fields used while parsing and
        /// encoding, so their values change whenever MapToAttributs loads a list entry or
        /// MapFromAttributs decodes a DST attribute.
        /// </summary>
        public UInt16 DSTYear
        {
            get
            {
                return (m_DSTYear);
            }
            set
            {
                m_DSTYear = value;
            }
        }
        public UInt32 DSTStart
        {
            get
            {
                return (m_DSTStart);
            }
            set
            {
                m_DSTStart = value;
            }
        }

        public UInt32 DSTEnd
        {
            get
            {
                return (m_DSTEnd);
            }
            set
            {
                m_DSTEnd = value;
            }
        }

        /// <summary>
        /// Returns and stores the array itself, not a copy.
        /// </summary>
        public byte[] ZoneName
        {
            get
            {
                return (m_ZoneName);
            }
            set
            {
                m_ZoneName = value;
            }
        }

        /// <summary>
        /// Backed by m_TransitionDSTOffset; list entries carry the same value as m_DSTOffset.
        /// </summary>
        public int TransitionDSTOffset
        {
            get
            {
                return (m_TransitionDSTOffset);
            }
            set
            {
                m_TransitionDSTOffset = value;
            }
        }

        /// <summary>
        /// Get-only: m_GatewayState is written directly by the JOIN_BUTTON_STATE case, by both
        /// AddToList overloads reading entries and by MapToAttributs.
        /// </summary>
        private byte GatewayState
        {
            get
            {
                return (m_GatewayState);
            }
        }

        /// <summary>
        /// Casts the raw state byte to the flag enum. Before any state arrives m_GatewayState is
        /// 0xFF, so every flag reads as set; test one bit with a bitwise AND against a member such
        /// as OSGIP_HUB_STATE_COMMISSIONED.
        /// </summary>
        public eGatewayStateFlag GatewayStateFlag
        {
            get
            {
                return ((eGatewayStateFlag)m_GatewayState);
            }
        }

        #endregion Message Properties

        #region Message Attribute Fields
        //These definition match one to one definition of controller status
        byte m_ControlerType;               //The Gateway Router Controller type
        UInt16 m_NodeID;                    //The Gateway Router Node ID
        byte m_LockCount;                   //The lock  count
        UInt16 m_JoinCount;                 //The join count
        UInt16 m_UnjoinCount;               //The unjoin count
        UInt32 m_ControllerUpTime;          //The controller uptime
        byte m_TotalLockCount;              //The total lock count
        eZigbeeNetworkStatus m_ZigBeeState; //ZigBee State
        byte m_ByteZigBeeState;             //Indications: 1-Gateway has network indication on, 2-Edlink indication
        UInt16 m_DSTYear;                   //Indicate the transition year.
        UInt32 m_DSTStart;                  //Indicate the beginning period
        UInt32 m_DSTEnd;                    //Indicate the ending period
        byte[] m_ZoneName;                  //Local time zone abbreviation.
        int m_TransitionDSTOffset;          //Local time zone offset, in minutes, for the transition period.
        /// <summary>
        /// Starts at 0xFF, all bits set, until a JOIN_BUTTON_STATE attribute or a list entry
        /// supplies a value.
        /// </summary>
        private byte m_GatewayState = 0xFF;
        #endregion Message Attribute Fields

        #region Class Fields

        /// <summary>
        /// Entries come from both AddToList overloads, and ExistInList keeps out a second entry
        /// with the same MAC and node ID.
        /// </summary>
        List<ControllerStatusInfo> m_ControllerList;    //Holds internal gateway router status

        #endregion Class Fields
    }
    #endregion
}
