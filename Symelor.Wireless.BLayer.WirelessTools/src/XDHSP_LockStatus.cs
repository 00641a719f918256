/*
 * Decodes and encodes a message that carries status records for one or more locks, each record
 * being a set of numbered attributes. On decoding, MapFromAttributs writes each attribute into the
 * private scalar fields, which hold the record being built. A LOCKID attribute after the first
 * record, or the end-of-stream marker, copies those fields into a new ControllerInfo in
 * m_ControllerList. On encoding, MapToAttributs reloads the scalar fields from the list entry at
 * iIndex and then reports the one attribute asked for, so the same fields serve as a scratch
 * record in both directions. GetMessageItemCT gives the record count, and Init must run before any
 * of this because it creates the list.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_LockStatus : XDHSP
    {
        /// <summary>
        /// The fields from here to m_LockModel hold only the record currently being decoded or
        /// encoded, not a store per lock; the next decoded record or the next encoded index
        /// overwrites them.
        /// </summary>
        private UInt16 m_DeviceID;
        private UInt16 m_BatteryLevel;
        private Byte m_BatteryState;
        private Byte m_LockHWFlags;
        private Byte m_LockFunction;
        private UInt32 m_Odometer;
        private Byte m_LastKeyPress;
        private UInt32 m_Openings;
        private UInt16 m_LockState;
        private byte [] m_LockModel;

        /// <summary>
        /// Static, so one value is shared by every instance; DeviceIDExistInList sets it just
        /// before the list search so that IsEqualDeviceID, which receives only the list item, has
        /// an ID to compare against.
        /// </summary>
        private static UInt16 CurrentDeviceID;

        /// <summary>
        /// Attribute IDs for the record fields, 0x3000 to 0x3009 in the same order as
        /// ControllerInfo's fields; ClassAttributeEnumType returns every member, ESGIP_TRANSNONE
        /// included.
        /// </summary>
        public enum LockStatusAttributs :int
        {
            LOCKID = 0x3000,
            BATTERYLEVEL = 0x3001,
            BATTERYSTATE = 0x3002,
            LOCKHWFlags = 0x3003,
            LOCKFUNCTION = 0x3004,
            ODOMETER = 0x3005,
            LASTKEYPRESS = 0x3006,
            OPENINGS = 0x3007,
            LOCKSTATE = 0x3008,
            LOCKMODEL = 0x3009,
            ESGIP_TRANSNONE=0xFFFF
        }

        /// <summary>
        /// One committed lock record; its fields mirror the outer class's private scalar fields and
        /// are public so AddToList and MapToAttributs can copy them one by one.
        /// </summary>
        [Serializable]
        public class ControllerInfo
        {
            public UInt16 m_DeviceID;
            public UInt16 m_BatteryLevel;
            public Byte m_BatteryState;
            public Byte m_LockHWFlags;
            public Byte m_LockFunction;
            public UInt32 m_Odometer;
            public Byte m_LastKeyPress;
            public UInt32 m_Openings;
            public UInt16 m_LockState;
            public byte[] m_LockModel;
        }

        /// <summary>
        /// Committed records in arrival order; Init creates it, so it is null only before Init
        /// runs.
        /// </summary>
        private List<ControllerInfo> m_ControllerList; 

        /// <summary>
        /// Returns a read-only wrapper over the live list, so later additions show through it,
        /// while the ControllerInfo objects it exposes are the same mutable instances the list
        /// holds.
        /// </summary>
        public IList<ControllerInfo> GetControllerList()
        {
            return m_ControllerList.AsReadOnly();
        }

        public byte[] LockModel
        {
            get { return this.m_LockModel; }
            set 
            { 
                // The setter copies into a new array, so a record already committed by AddToList
                // keeps its own bytes when the next LOCKMODEL attribute is decoded; the getter
                // hands out the stored array itself.
                m_LockModel = new byte[value.Length];
                value.CopyTo(m_LockModel,0);
            }
        }

        public UInt16 DeviceID
        {
            get { return this.m_DeviceID; }
            set { this.m_DeviceID = value; }
        }

        public UInt16 BatteryLevel
        {
            get { return this.m_BatteryLevel; }
            set { this.m_BatteryLevel = value; }
        }

        public Byte BatteryState
        {
            get { return this.m_BatteryState; }
            set { this.m_BatteryState = value; }
        }

        public Byte LockHWFlags
        {
            get { return this.m_LockHWFlags; }
            set { this.m_LockHWFlags = value; }
        }

        public Byte LockFunction
        {
            get { return this.m_LockFunction; }
            set { this.m_LockFunction = value; }
        }

        public UInt32 Odometer
        {
            get { return this.m_Odometer; }
            set { this.m_Odometer = value; }
        }

        public Byte LastKeyPress
        {
            get { return this.m_LastKeyPress; }
            set { this.m_LastKeyPress = value; }
        }

        public UInt32 Openings
        {
            get { return this.m_Openings; }
            set { this.m_Openings = value; }
        }

        public UInt16 LockState
        {
            get { return this.m_LockState; }
            set { this.m_LockState = value; }
        }

        public XDHSP_LockStatus(eMessageClass eMessageID)
            : base(eMessageID)
        {
            // Init runs here so the record list exists before any attribute is mapped.
            Init();
        }

        protected override void Init()
        {
            base.Init();

            // Each Init call replaces the list, dropping any records already committed.
            m_ControllerList = new List<ControllerInfo>();
        }

        /// <summary>
        /// Snapshots the current scalar fields as a new record and appends it without the duplicate
        /// DeviceID check the other overload makes; a failure is logged and swallowed, so the
        /// caller gets no result.
        /// </summary>
        public void AddToList()
        {
            try
            {
                ControllerInfo Item1 = new ControllerInfo();
                Item1.m_BatteryLevel = this.BatteryLevel;
                Item1.m_BatteryState = this.BatteryState;
                Item1.m_DeviceID = this.DeviceID;
                Item1.m_LastKeyPress = this.LastKeyPress;
                Item1.m_LockFunction = this.LockFunction;
                Item1.m_LockHWFlags = this.LockHWFlags;
                // Only the reference is copied; the record stays apart from later models because
                // the LockModel setter allocates a new array on each set.
                Item1.m_LockModel = this.LockModel;
                Item1.m_LockState = this.LockState;
                Item1.m_Odometer = this.Odometer;
                Item1.m_Openings = this.Openings;
                m_ControllerList.Add(Item1);
            }
            catch (System.Exception E)
            {
                m_EventLog.LogError("XDHSP_GatewayRouterIdentification:AddToList2 failed:", E);
            }
        }

        /// <summary>
        /// Appends a record built by the caller and returns true, or returns false for a null item,
        /// for a DeviceID already in the list, or on an exception. Example: with records for
        /// DeviceIDs 5 and 9 stored, adding another with DeviceID 9 returns false and the count
        /// stays at 2.
        /// </summary>
        public bool AddToList(ControllerInfo AnItem)
        {
            bool bRet = true;
            try
            {
                if (AnItem == null)
                {
                    bRet = false;
                }
                else
                {
                    if (!DeviceIDExistInList(AnItem.m_DeviceID))
                    {
                        m_ControllerList.Add(AnItem);
                    }
                    else
                    {
                        bRet = false;
                    }
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_GatewayRouterIdentification:AddToList1 failed: ", E);
            }
            return bRet;
        }

        protected override Array ClassAttributeEnumType()
        {
            LockStatusAttributs.ESGIP_TRANSNONE.GetType();
            // Returns every value of LockStatusAttributs as an Array, obtained through the enum's
            // runtime type.
            return Enum.GetValues(((Object)LockStatusAttributs.ESGIP_TRANSNONE).GetType());
        }

        protected override int GetMessageItemCT()
        {
            // Gives the number of records to encode, which is the list count once Init has run, so
            // an empty list gives 0; 1 is returned only when the list is null.
            if (m_ControllerList != null)
                return m_ControllerList.Count;
            return 1;
        }

        private void AssignValue(object oDataSrc, ref UInt16 MyValue)
        {
            // Decodes a UInt16 from the attribute bytes: Marshal.SizeOf of the value gives a
            // length of 2, and the current field value seeds the boxed result before it is
            // converted back. The UInt32 and Byte overloads below do the same with lengths 4 and
            // 1.
            byte[] Data = (byte[])oDataSrc;
            object oTmp = MyValue;
            DeSerialize(ref Data, System.Runtime.InteropServices.Marshal.SizeOf(MyValue), MyValue.GetType(), ref oTmp);
            MyValue = Convert.ToUInt16(oTmp);
        }

        private void AssignValue(object oDataSrc, ref UInt32 MyValue)
        {
            byte[] Data = (byte[])oDataSrc;
            object oTmp = MyValue;
            DeSerialize(ref Data, System.Runtime.InteropServices.Marshal.SizeOf(MyValue), MyValue.GetType(), ref oTmp);
            MyValue = Convert.ToUInt32(oTmp);
        }

        private void AssignValue(object oDataSrc, ref Byte MyValue)
        {
            byte[] Data = (byte[])oDataSrc;
            object oTmp = MyValue;
            DeSerialize(ref Data, System.Runtime.InteropServices.Marshal.SizeOf(MyValue), MyValue.GetType(), ref oTmp);
            MyValue = Convert.ToByte(oTmp);
        }

        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            // Called once per attribute while decoding; iIndex is used here only to tell whether a
            // record has already been started. Unknown IDs match no case and still return true,
            // while any exception is logged and returns false.
            bool bRet = true;
            try
            {
                if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID)
                {
                    byte[] Data = (byte[])oData;
                    object oTmp = this.TransactionID;
                    // The transaction ID length comes from the field's own type through
                    // Marshal.SizeOf, as in AssignValue.
                    DeSerialize(ref Data, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTmp);
                    this.TransactionID = Convert.ToUInt32(oTmp);
                    bRet = true;
                }
                else if (ID == (ushort)eGlobalAttributes.ESGIP_MSG_EOS)
                {
                    // Commits the last record. iIndex is 1 here only when the message held no
                    // record.
                    if (iIndex > 1)
                    {
                        AddToList();
                    }
                }
                else
                {
                    switch (ID)
                    {
                        case (ushort)LockStatusAttributs.LOCKID:
                            {
                                // A LOCKID starts a new record, so when iIndex is above 1 the
                                // fields still hold the previous record, which is committed before
                                // DeviceID is overwritten. Example: for attributes LOCKID,
                                // BATTERYLEVEL, LOCKID, BATTERYLEVEL, end-of-stream, with iIndex
                                // above 1 at the second LOCKID and at the end, two records are
                                // committed: the first at the second LOCKID and the second at
                                // end-of-stream.
                                if (iIndex > 1)
                                {
                                    AddToList();
                                }
                                AssignValue(oData, ref m_DeviceID);
                                break;
                            }

                        case (ushort)LockStatusAttributs.BATTERYLEVEL:
                            {
                                AssignValue(oData, ref m_BatteryLevel);
                                break;
                            }

                        case (ushort)LockStatusAttributs.BATTERYSTATE:
                            {
                                AssignValue(oData, ref m_BatteryState);
                                break;
                            }

                        case (ushort)LockStatusAttributs.LOCKHWFlags:
                            {
                                AssignValue(oData, ref m_LockHWFlags);
                                break;
                            }

                        case (ushort)LockStatusAttributs.LOCKFUNCTION:
                            {
                                AssignValue(oData, ref m_LockFunction);
                                break;
                            }

                        case (ushort)LockStatusAttributs.ODOMETER:
                            {
                                AssignValue(oData, ref m_Odometer);
                                break;
                            }

                        case (ushort)LockStatusAttributs.LASTKEYPRESS:
                            {
                                AssignValue(oData, ref m_LastKeyPress);
                                break;
                            }

                        case (ushort)LockStatusAttributs.OPENINGS:
                            {
                                AssignValue(oData, ref m_Openings);
                                break;
                            }

                        case (ushort)LockStatusAttributs.LOCKSTATE:
                            {
                                AssignValue(oData, ref m_LockState);
                                break;
                            }

                        case (ushort)LockStatusAttributs.LOCKMODEL:
                            {
                                byte[] Data = (byte[])oData;
                                // The incoming array is cloned and the setter copies it again, so
                                // the stored model never shares the caller's buffer.
                                LockModel = (byte[])Data.Clone();
                                break;
                            }
                    }
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_LockStatus:MapFromAttributs failed: ", E);
            }
            return bRet;
        }

        protected override bool MapToAttributs(ushort ID, ref Object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            // Encodes one attribute of the record at zero-based position iIndex. When the list has
            // an entry there, its values are first loaded into the scalar fields; otherwise the
            // fields keep whatever they held. Example: with two records, iIndex 1 loads the second
            // one and iIndex 2 leaves the fields unchanged.
            bool bRet = true;
            try
            {
                if (m_ControllerList!=null && m_ControllerList.Count > iIndex)
                {
                    ControllerInfo Item1 = m_ControllerList[iIndex];
                    this.BatteryLevel = Item1.m_BatteryLevel;
                    this.BatteryState = Item1.m_BatteryState;
                    this.DeviceID = Item1.m_DeviceID;
                    this.LastKeyPress = Item1.m_LastKeyPress;
                    this.LockFunction = Item1.m_LockFunction;
                    this.LockHWFlags = Item1.m_LockHWFlags;
                    this.LockModel = (byte[])Item1.m_LockModel.Clone();
                    this.LockState = Item1.m_LockState;
                    this.Odometer = Item1.m_Odometer;
                    this.Openings = Item1.m_Openings;
                }

                switch (ID)
                {
                    case (ushort)LockStatusAttributs.LOCKID:
                        {
                            // Each case pairs a field with the attribute type of its width: 16-bit
                            // unsigned for LOCKID, BATTERYLEVEL and LOCKSTATE, 8-bit for the byte
                            // fields, 32-bit for ODOMETER and OPENINGS, and an octet string for
                            // the model.
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                            oData = m_DeviceID;
                        } break;
                    case (ushort)LockStatusAttributs.BATTERYLEVEL:
                        {
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                            oData = m_BatteryLevel;
                        } break;
                    case (ushort)LockStatusAttributs.BATTERYSTATE:
                        {
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            oData = m_BatteryState;
                        } break;
                    case (ushort)LockStatusAttributs.LOCKHWFlags:
                        {
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            oData = m_LockHWFlags;
                        } break;
                    case (ushort)LockStatusAttributs.LOCKFUNCTION:
                        {
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            oData = m_LockFunction;
                        } break;
                    case (ushort)LockStatusAttributs.ODOMETER:
                        {
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            oData = m_Odometer;
                        } break;
                    case (ushort)LockStatusAttributs.LASTKEYPRESS:
                        {
                            AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                            oData = m_LastKeyPress;
                        } break;
                    case (ushort)LockStatusAttributs.OPENINGS:
                        {
                            AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                            oData = m_Openings;
                        } break;
                    case (ushort)LockStatusAttributs.LOCKSTATE:
                        {
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                            oData = m_LockState;
                        } break;
                    case (ushort)LockStatusAttributs.LOCKMODEL:
                        {
                            AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                            oData = LockModel;
                        } break;
                    default:
                        {
                            // An ID outside the cases, ESGIP_TRANSNONE included, returns false and
                            // leaves oData and AType as they came in.
                            bRet = false;
                        } break;
                } 
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_LockStatus:MapToAttributs failed: ", E);
            }
            return bRet;
        }

        // Compares a Device ID with the current Device ID
        private static bool IsEqualDeviceID(ControllerInfo obj)
        {
            if (obj.m_DeviceID == CurrentDeviceID)
            {
                return true;
            }

            return false;
        }

        // Checks whether a Device ID exists in the list of controllers
        private bool DeviceIDExistInList(UInt16 uiDeviceID)
        {
            // Set before Find because the predicate reads this static field instead of taking the
            // ID as an argument.
            CurrentDeviceID = uiDeviceID;

            if (m_ControllerList != null)
            {
                // Check if device ID exists in the list of devices
                if (null == this.m_ControllerList.Find(IsEqualDeviceID))
                {
                    // Device ID doesn't exist.
                    return false;
                }
                else
                {
                    // Device ID exists
                    return true;
                }
            }
            else
            {
                return false;
            }
        }
    }
}
