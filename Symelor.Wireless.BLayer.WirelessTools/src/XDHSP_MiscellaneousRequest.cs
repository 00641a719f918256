/*
 * Carries one of four hub requests, where the kind of request is given by which attribute ID
 * appears rather than by a value, plus a busy flag for the lock programming case. MapFromAttributs
 * records the kind in MiscellaneousRequestAttributes and, for programming readiness, reads the
 * flag from the first payload byte. MapToAttributs then emits data only for the attribute ID that
 * matches the stored kind. The kind and the flag are state shared by decoding, the public
 * accessors and encoding. A fresh instance holds ESGIP_HUB_MISC_TIMESYNC_NONE, the enum's zero
 * value, for which every encode call returns false.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class XDHSP_MiscellaneousRequest : XDHSP
    {
        /// <summary>
        /// Attribute IDs 0x2700 to 0x2703 name the request kinds; ESGIP_HUB_MISC_TIMESYNC_NONE is
        /// 0, so it is also the value of a kind field that was never set.
        /// </summary>
        public enum eMiscellaneousRequestAttributes : int
        {
            ESGIP_HUB_MISC_TIMESYNC_REQUEST = 0x2700,
            ESGIP_HUB_MISC_LOCK_PROG_READY = 0x2701,
            ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE = 0x2702,
            ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE = 0x2703,
            ESGIP_HUB_MISC_TIMESYNC_NONE = 0X0000,
        }

        protected override Array ClassAttributeEnumType()
        {
            eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_NONE.GetType();
            // Returns every value of eMiscellaneousRequestAttributes, obtained through the enum's
            // runtime type.
            return Enum.GetValues(((Object)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_NONE).GetType());
        }

        private bool m_bIsLockBusyProg = false; // used to store the value of Is Lock Busy Programming     
        /// <summary>
        /// True only when the last decoded or assigned kind is the offline notice; setting
        /// IsLockBusyProg afterwards changes the kind and makes this false.
        /// </summary>
        public bool IsInternalGatewayOffline()
        {
           return ( (this.MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE) ? true : false );
        }

        public bool IsInternalGatewayOnline()
        {
            return ((this.MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE) ? true : false);
        }                       

        /// <summary>
        /// Current request kind, written by MapFromAttributs, by its own setter and by the
        /// IsLockBusyProg setter, and read by every MapToAttributs case.
        /// </summary>
        private eMiscellaneousRequestAttributes m_eMiscellaneousRequestAttributes;

        public eMiscellaneousRequestAttributes MiscellaneousRequestAttributes
        {
            get { return this.m_eMiscellaneousRequestAttributes; }
            set { this.m_eMiscellaneousRequestAttributes = value; }
        }

        /// <summary>
        /// Whether the lock is busy programming.
        /// Setting it also marks the request as a lock programming ready message.
        /// </summary>
        public bool IsLockBusyProg
        {
            get { return this.m_bIsLockBusyProg; }
            set 
            {                 
                this.m_bIsLockBusyProg = value;
                // This replaces any other kind, whatever flag value is assigned, so a decoded
                // offline or time sync request is re-encoded as a programming readiness message
                // once the flag is set.
                this.MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY;                
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="eMessageID"> Message ID for this API </param>
        public XDHSP_MiscellaneousRequest(eMessageClass eMessageID)
            : base(eMessageID)
        {
            Init();
        }

        /// <summary>
        /// Initialize members.
        /// Overridden from base class. Must be called by constructors .
        /// </summary>
        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Get number of message items in this class
        /// </summary>
        protected override int GetMessageItemCT()
        {
            // The message always holds one request, and neither mapping method uses iIndex.
            return 1;
        }

        /// <summary>
        /// Function to mape Attribute Data into Class Members.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute Data</param>
        /// <param name="iIndex">Index within Attribute</param>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            // Unknown IDs reach the default case and still return true, leaving the kind
            // unchanged.
            bool bRet = true;
            try
            {
                if (ID == (ushort)eGlobalAttributes.ESGIP_TRANS_ID)
                {
                    Byte[] Data = (byte[])oData;
                    object oTmp = this.TransactionID;
                    DeSerialize(ref Data, Marshal.SizeOf(this.TransactionID), this.TransactionID.GetType(), ref oTmp);
                    this.TransactionID = Convert.ToUInt32(oTmp);
                    bRet = true;
                }
                else
                    switch (ID)
                    {
                        case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_REQUEST:
                            {
                                // For the time sync and gateway cases the payload is not read; the
                                // attribute's presence alone sets the kind.
                                MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_REQUEST;
                                break;
                            }
                        case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY:
                            {
                                // The kind is set before the payload is read, so an empty payload
                                // throws after the kind has already changed, and the catch returns
                                // false.
                                MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY;
                                int Value = Convert.ToInt32(((Byte[])oData)[0]);
                                // A first byte of 0 means busy and any other value means ready.
                                // Example: byte 0x00 sets the flag to true, and byte 0x01 sets it
                                // to false.
                                if (Value == 0)
                                {
                                    this.m_bIsLockBusyProg = true;
                                }
                                else
                                {
                                    this.m_bIsLockBusyProg = false;
                                }
                                break;
                            }
                        case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE:
                            {
                                MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE;
                                break;
                            }
                        case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE:
                            {
                                MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE;
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_TimeSynchRequest:MapFromAttributs failed: ", E);
            }
            return bRet;
        }

        /// <summary>
        /// Function to map Class memebers into Attribute.
        /// Overridden from base class.
        /// </summary>
        /// <param name="ID">Attribute ID</param>
        /// <param name="oData">Attribute data</param>
        /// <param name="AType">Attribute Type</param>
        /// <param name="iIndex">Index within attribute</param>
        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool bRet = true;
            try
            {
                // Each case returns data only when the stored kind matches the requested ID;
                // otherwise it returns false and leaves oData and AType untouched.
                switch (ID)
                {
                    case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY:
                        {
                            if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY)
                            {
                                AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                                // The flag is inverted on the way out, so the boolean mirrors the
                                // incoming byte: a request decoded from 0x00 (busy) is encoded as
                                // false, and one decoded from 0x01 as true.
                                oData = !(this.m_bIsLockBusyProg);
                            }
                            else
                            {
                                bRet = false;
                            }
                            break;
                        }
                    case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_REQUEST:
                        {
                            // Besides the time sync request itself, this ID also yields the
                            // programming readiness boolean when the stored kind is
                            // LOCK_PROG_READY, so for that kind both IDs carry the same value.
                            if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_TIMESYNC_REQUEST)
                            {
                                // Time sync and gateway notices carry no value; a null with the
                                // no-data type is the whole attribute.
                                oData = null;
                                AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            }
                            else if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_LOCK_PROG_READY)
                            {
                                AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                                oData = !(this.m_bIsLockBusyProg);  
                                // if the internal busy programming is set to true i.e. "Busy" ..
                                //  the API always has to be sent with zero so the gateway knows.
                                // When the internal flag is set to false, i.e. "Ready" then the 
                                //  API will be sent with a 1 signifying that the lock is ready.
                            }
                            else
                            {
                                bRet = false;
                            }
                            break;
                        }
                    case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE:
                        {
                            if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE)
                            {
                                oData = null;
                                AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            }
                            else
                            {
                                bRet = false;
                            }
                            break;
                        }
                    case (UInt16)eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE:
                        {
                            if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.ESGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE)
                            {
                                oData = null;
                                AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                            }
                            else
                            {
                                bRet = false;
                            }
                            break;
                        }
                    default:
                        {
                            bRet = false;
                            break;
                        }
                }
            }
            catch (System.Exception E)
            {
                bRet = false;
                m_EventLog.LogError("XDHSP_TimeSynchRequest:MapToAttributs failed: ", E);
            }

            return bRet;
        }
    }
}
