/*
 * Holds a single kind of request sent between hub and host, such as a time sync, a lock
 * programming ready flag, a communication check, a gateway offline or online notice, or a daylight
 * saving year query. MapFromAttributs records which kind arrived in MiscellaneousRequestAttributes
 * and stores any payload. MapToAttributs answers only for the attribute that matches the recorded
 * kind, so one object encodes at most one request attribute. Setting IsLockBusyProg also selects
 * the lock programming kind.
 */
using System;
using System.Runtime.InteropServices;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable]
    public class eDHSP_MiscellaneousRequest : eDHSP
    {
        #region member
        /// <summary>
        /// Holds the inverse of the boolean on the wire: the wire value true means not busy.
        /// </summary>
        private bool m_bIsLockBusyProg;
        /// <summary>
        /// Starts at 0, which is OSGIP_HUB_MISC_TIMESYNC_NONE, so MapToAttributs returns false for
        /// every ID until a kind is set.
        /// </summary>
        private eMiscellaneousRequestAttributes m_eMiscellaneousRequestAttributes;
        /// <summary>
        /// Only filled when a DST year attribute is decoded; it is sent only when that kind is
        /// selected.
        /// </summary>
        private UInt16 m_DSTInfoRequestYear;
        #endregion
        #region public functions
        public UInt16 DSTInfoRequestYear
        {
            get { return m_DSTInfoRequestYear; }
            set { m_DSTInfoRequestYear = value; }
        }
        #endregion
        public enum eMiscellaneousRequestAttributes
        {
            /// <summary>
            /// The IDs double as the request kind, and ClassAttributeEnumType returns all seven
            /// values.
            /// </summary>
            OSGIP_HUB_MISC_TIMESYNC_REQUEST = 0x2700, /* octet stream, dummy in request */
            OSGIP_HUB_MISC_LOCK_PROG_READY = 0x2701,  /* Boolean, dummy in request */
            OSGIP_HUB_MISC_COMM_CHECK = 0x2702,       /* Boolean, dummy in request */
            OSGIP_HUB_MISC_INTERNAL_DST_REQUEST_YEAR = 0x2703,  /* Internal year in Hub for DST   */
            OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE = 0x2704,
            OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE = 0x2705,

            OSGIP_HUB_MISC_TIMESYNC_NONE = 0x00
        };


        #region functions
        public eMiscellaneousRequestAttributes MiscellaneousRequestAttributes
        {
            get { return m_eMiscellaneousRequestAttributes; }
            set { m_eMiscellaneousRequestAttributes = value; }
        }

        public bool IsLockBusyProg
        {
            // Setting the flag also switches the request kind, so a following MapToAttributs
            // encodes the lock programming attribute and no other.
            set { m_bIsLockBusyProg = value; MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_LOCK_PROG_READY; }
            get { return m_bIsLockBusyProg; }
        }
        public eDHSP_MiscellaneousRequest(eMessageClass eMessageID)
            : base(eMessageID)
        {
            this.Init();
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// Both checks test only the recorded kind, which MapFromAttributs sets when a gateway
        /// offline or online attribute is received.
        /// </summary>
        public bool IsInternalGatewayOffline()
        {
            return MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE;
        }

        public bool IsInternalGatewayOnline()
        {
            return MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE;
        }


        protected override System.Array ClassAttributeEnumType()
        {
            eMiscellaneousRequestAttributes tempEnum = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_TIMESYNC_NONE;
            return Enum.GetValues(tempEnum.GetType());
        }

        protected override int GetMessageItemCT()
        {
            return 1; // if guys with more messages we may want to overridet
        }


        /// <summary>
        /// Each recognised ID overwrites the recorded kind, so when a message carries several, the
        /// last one decoded wins. Unknown IDs leave it unchanged and return true.
        /// </summary>
        protected override bool MapFromAttributs(UInt16 ID, object oData, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                if ((UInt16)eMessage_eDHSP.OSGIP_DHSP_TRANSID == ID)
                {
                    /* transaction ID  */
                    byte[] pData = (byte[])oData;

                    object oTemp;
                    oTemp = TransactionID;

                    DeSerialize(ref pData,
                                Marshal.SizeOf(TransactionID),
                                TransactionID.GetType(),
                                ref oTemp);
                    TransactionID = Convert.ToUInt32(oTemp);

                    retResult = true;
                }
                else
                {
                    switch((eMiscellaneousRequestAttributes)ID)
                    {
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_TIMESYNC_REQUEST:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_TIMESYNC_REQUEST;
                        }break;
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_LOCK_PROG_READY:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_LOCK_PROG_READY;
                            byte[] pData = (byte[])oData;
                            // The first byte is read directly. Example: 00 sets busy to true and
                            // 01 sets it to false. An empty array throws, which is caught, logged,
                            // and returns false after the kind has already been set.
                            if(Convert.ToInt32(pData[0]) == 0)
                            {
                                m_bIsLockBusyProg = true;
                            }
                            else
                            {
                                m_bIsLockBusyProg = false;
                            }

                        }break;
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_COMM_CHECK:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_COMM_CHECK;
                        }break;
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE;
                        }break;
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE;
                        }break;
                        case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_DST_REQUEST_YEAR:
                        {
                            MiscellaneousRequestAttributes = eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_DST_REQUEST_YEAR;
                            byte[] pData = (byte[])oData;

                            object oTemp;
                            oTemp = m_DSTInfoRequestYear;

                            // The year is read as two bytes, the size of UInt16.
                            DeSerialize(ref pData,
                                        Marshal.SizeOf(m_DSTInfoRequestYear),
                                        m_DSTInfoRequestYear.GetType(),
                                        ref oTemp);
                            m_DSTInfoRequestYear = Convert.ToUInt16(oTemp);
      
                        }break;
                    }
                }
            }
            catch ( Exception e )
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_TimeSynchRequest:MapFromAttributs failed: ", e);
            }

            return retResult;
        }

       

        protected override bool MapToAttributs(UInt16 ID, ref object oData, ref eAttributeTypes AType, UInt16 iIndex)
        {
            bool retResult = true;

            try
            {
                switch((eMiscellaneousRequestAttributes)ID)
                {
                    default:
                    {
                        retResult = false;
                    } break;
                    // Sends the inverse of the busy flag, so a busy value of true goes out as
                    // false, reversing the decoding above.
                    case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_LOCK_PROG_READY:
                    {
                        // This guard appears in every case: a request for an attribute other than
                        // the recorded kind returns false.
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_LOCK_PROG_READY)
                        {
                            AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                            oData = !m_bIsLockBusyProg;
                        }
                        else
                        {
                            retResult = false;
                        }
                    }break;
                    // These kinds carry no payload, so oData is null and the type marks that there
                    // is no data.
                    case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_TIMESYNC_REQUEST:
                    {
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_TIMESYNC_REQUEST)
                        {
                            // we are a request  no data in response,
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                        }
                        else
                        {
                            retResult = false;
                        }

                    }break;
                    case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_COMM_CHECK:
                    {
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_COMM_CHECK)
                        {
                            // we are a request  no data in response,
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                        }
                        else
                        {
                            retResult = false;
                        }
                    }break;
                    case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE:
                    {
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_OFFLINE)
                        {
                            // we are a request  no data in response,
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                        }
                        else
                        {
                            retResult = false;
                        }
                    }break;
                    case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE:
                    {
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_GATEWAY_ONLINE)
                        {
                            // we are a request  no data in response,
                            oData = null;
                            AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                        }
                        else
                        {
                            retResult = false;
                        }
                    }break;
                     // Sends the stored year as an unsigned 16-bit value.
                     case eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_DST_REQUEST_YEAR:
                    {
                        if (MiscellaneousRequestAttributes == eMiscellaneousRequestAttributes.OSGIP_HUB_MISC_INTERNAL_DST_REQUEST_YEAR)
                        {
                            oData = m_DSTInfoRequestYear;
                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                        }
                        else
                        {
                            retResult = false;
                        }
                    }break;
                }

            }
            catch (Exception e)
            {
                retResult = false;
                m_EventLog.LogError("eDHSP_TimeSynchRequest:MapToAttributs failed: ", e);
            }

            return retResult;
        }
        #endregion
    }
}
