/*
 * Carries one lock-control request at a time (remote command, audit request, factory reset,
 * diagnostics or ZAC status) plus a broadcast door list, and maps it to and from numbered
 * attributes. Each public request method stores its value and sets m_eSelLockControl to the
 * matching attribute ID, so the last call decides what is sent. MapToAttributs returns data only
 * in three cases: for the ID equal to that selector, for the ZAC node ID while the selector is
 * ZAC_STATUS, and for the broadcast list when it is populated. MapFromAttributs decodes received
 * byte arrays into the same fields and sets the selector for request kinds, which callers read
 * back through the Selected* properties.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Data.SqlClient;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    // handles lock operations and requests lock audits
    [Serializable()]
    public class XDHSP_LockControl : XDHSP
    {



        /// <summary>
        /// Here are all possible combination of the attrib ID 
        /// </summary>
        public enum eLockControlAttributes : int
        {
            ESGIP_LOCK_CONTROL_ZAC_STATUS = 0x1100,
            ESGIP_LOCK_CONTROL_REMOTE_CMD = 0x1101,
            ESGIP_LOCK_CONTROL_GET_AUDIT = 0x1102,
            ESGIP_LOCK_CONTROL_RESET_FACTORY = 0x1103,
            ESGIP_LOCK_CONTROL_DIAG = 0x1104,
            ESGIP_LOCK_CONTROL_ZAC_NODE_ID = 0x1105,

            ESGIP_LOCK_CONTROL_BROADCAST_DOOR_LIST = 0xF002,


            ESGIP_LOCK_CONTROL_NONE = 0x0000,

        }

        /// <summary>
        /// Result reported back by the ZAC layer. ESGIP_ZAC_NONE (0xff) is the value before any
        /// response arrives.
        /// </summary>
        public enum eZACStatus : int
        {
            ESGIP_ZAC_REJECTED = 0x00,
            ESGIP_ZAC_ACCEPTED = 0x01,

            ESGIP_ZAC_NONE = 0xff,

        }

        #region Enums from CSTD_ESGIP

        /// <summary>
        /// Command codes sent as a single byte in the remote-command payload. All of them fit in a
        /// byte; the largest is 0x80.
        /// </summary>
        public enum eRemoteLockCommand : int
        {
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_SYSTEM_LOCK")]
            ESGIP_REMOTE_SYSTEM_LOCK = 0x0001,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_SYSTEM_PASSAGE")]
            ESGIP_REMOTE_SYSTEM_PASSAGE = 0x0002,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_SYSTEM_DEFAULT_TO_NORMAL")]
            ESGIP_REMOTE_SYSTEM_DEFAULT_TO_NORMAL = 0x0003,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_UNLOCK")]
            ESGIP_REMOTE_UNLOCK = 0x0004,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_LOCATE")]
            ESGIP_REMOTE_LOCATE = 0x0005,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_PASSAGE")]
            ESGIP_REMOTE_PASSAGE = 0x0006,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_LOCK")]
            ESGIP_REMOTE_LOCK = 0x0007,
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_CANCEL_PASSAGE_LOCK")]
            ESGIP_REMOTE_CANCEL_PASSAGE_LOCK = 0x0008,            
            [StringValue("eRemoteLockCommand.ESGIP_REMOTE_CANCEL_TEMP_CARD")]
            ESGIP_REMOTE_CANCEL_TEMP_CARD = 0x0080,

            ESGIP_REMOTE_NONE = 0x0000,

        }

        #endregion

        // Specific to the layer Access
        ushort m_ZacNodeID;

        // Special case of Cancel of a Temp card - the M-Card ID is needed
        uint m_MagUserIDForTempCancel;



        eRemoteLockCommand m_eRemoteLockCommand;

        /// <summary>
        /// Starts as ESGIP_ZAC_NONE, so SelectedZACStatus reads 0xff until ZACResponse or a
        /// received ZAC_STATUS sets it.
        /// </summary>
        private eZACStatus m_eZACStatus = eZACStatus.ESGIP_ZAC_NONE;

        byte[] m_LockRemoteRequest;

        ushort m_GetLockAudit;

        uint m_ResetToFactory;

        /// <summary>
        /// Set true only when a DIAG attribute is received.
        /// </summary>
        bool m_bLockStatus;

        private eZACStatus ZACAuthenticated
        {
            get { return m_eZACStatus; }
            set { m_eZACStatus = value; }
        }

        private byte[] LockRemoteRequest
        {
            get { return m_LockRemoteRequest; }
            set { m_LockRemoteRequest = value; }
        }

        private ushort RequestNMostRecentLockAudits
        {
            get { return m_GetLockAudit; }
            set { m_GetLockAudit = value; }
        }
        private uint ResetToFactory
        {
            get { return m_ResetToFactory; }
            set { m_ResetToFactory = value; }
        }

        private bool RequestLockStatus
        {
            get { return m_bLockStatus; }
            set { m_bLockStatus = value; }
        }

        /// <summary>
        /// Which request this message holds. As an unassigned enum field it starts at 0,
        /// ESGIP_LOCK_CONTROL_NONE. No request attribute ID (all are nonzero) matches it until a
        /// request method or a received attribute sets it.
        /// </summary>
        eLockControlAttributes m_eSelLockControl;

        /// <summary>
        /// Byte 0 is the command code. Up to four following bytes are copied into a zeroed 4-byte
        /// buffer and read as a ZCL time, so a short payload leaves the missing bytes zero. For
        /// example, with 3 bytes, bytes 1 and 2 fill buffer slots 0 and 1, and slots 2 and 3 stay
        /// 0. A null or empty array changes nothing. A byte with no matching enum name is still
        /// stored as it is.
        /// </summary>
        private void DecryptRemoteCommand(byte[] bValue)
        {
            if (null != bValue)
            {
                if (0 < bValue.Length)
                {
                    m_eRemoteLockCommand = (eRemoteLockCommand)bValue[0];
                    byte[] uIPValue_LE = new byte[4];
                    for (int i = 0; i < 4 && bValue.Length > 1 + i; i++)
                    {
                        uIPValue_LE[i] = bValue[1 + i];
                    }
                    uint uiZCLTime = 0;
                    object oIP = uiZCLTime;
                    DeSerialize(ref uIPValue_LE, Marshal.SizeOf(uiZCLTime), uiZCLTime.GetType(), ref oIP);
                    uiZCLTime = (uint)oIP;

                    DateTime dtLockTime = this.ConvertToDateTime(uiZCLTime);

                }
            }
        }
        /// <summary>
        /// Builds the 5-byte payload: byte 0 is the command, and bytes 1 to 4 are the current local
        /// time in ZCL form as returned by Serialize for a 4-byte uint. The time is taken on each
        /// call, so two calls can give different bytes.
        /// </summary>
        private byte[] EncryptedRemoteCommand()
        {
            uint uiZCLTime = this.ConvertDateTimeToZCL(DateTime.Now);
            byte[] bValue = new byte[5];
            bValue[0] = (byte)m_eRemoteLockCommand;
            object oIP_BE = uiZCLTime;
            byte[] uIP_BE = Serialize(oIP_BE, Marshal.SizeOf(uiZCLTime));
            for (int i = 0; i < 4; i++)
            {
                bValue[1 + i] = uIP_BE[i];
            }
            return bValue;
        }

        /// <summary>
        /// Enum.GetValues returns the members sorted by value: NONE (0), then 0x1100 to 0x1105,
        /// then 0xF002 for the broadcast list.
        /// </summary>
        protected override System.Array ClassAttributeEnumType()
        {
            eLockControlAttributes eAttributeSelected = eLockControlAttributes.ESGIP_LOCK_CONTROL_NONE;
            return Enum.GetValues(eAttributeSelected.GetType());
        }

        public XDHSP_LockControl(eMessageClass eMessageID)
            : base(eMessageID)
        {

            Init();
        }

        protected override void Init()
        {
            base.Init();
        }

        /// <summary>
        /// ZAC layer sends back the result of the communication with TheAccess
        /// </summary>
        /// <param name="aZACStatus"></param>
        /// <param name="ZacNodeID"></param>
        public void ZACResponse(eZACStatus aZACStatus, ushort ZacNodeID)
        {
            ZACAuthenticated = aZACStatus;
            m_eSelLockControl = eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_STATUS;
            m_ZacNodeID = ZacNodeID;
        }

        public void SetMagUserIDForTempCancel(uint uiMagUserID)
        {
            m_MagUserIDForTempCancel = uiMagUserID;
        }

        public eZACStatus SelectedZACStatus
        {
            get { return m_eZACStatus; }
        }

        public ushort ZACNodeID
        {
            get { return m_ZacNodeID; }
        }

        public ushort SelectedNbrAudits
        {
            get { return m_GetLockAudit; }
        }

        public uint SelectedResetToFactory
        {
            get { return m_ResetToFactory; }
        }



        public eRemoteLockCommand SelectedRemoteCommand
        {
            get { return m_eRemoteLockCommand; }
        }

        /// <summary>
        /// Each request method below overwrites the selector, so calling two of them keeps only the
        /// last. The values of earlier requests stay in their fields but are no longer sent.
        /// </summary>
        public void RemoteCommand(eRemoteLockCommand aRemLockCmd)
        {
            m_eRemoteLockCommand = aRemLockCmd;
            m_eSelLockControl = eLockControlAttributes.ESGIP_LOCK_CONTROL_REMOTE_CMD;
        }

        public void GetMostRecentAudits(ushort NbrOfAudits)
        {
            m_GetLockAudit = NbrOfAudits;
            m_eSelLockControl = eLockControlAttributes.ESGIP_LOCK_CONTROL_GET_AUDIT;
        }

        /// <summary>
        /// The key is passed on unchanged as the 32-bit RESET_FACTORY value.
        /// </summary>
        public void FactoryReset(uint aMagicKey)
        {
            m_ResetToFactory = aMagicKey;
            m_eSelLockControl = eLockControlAttributes.ESGIP_LOCK_CONTROL_RESET_FACTORY;
        }

        /// <summary>
        /// Diagnostics carries no value; only the selector changes.
        /// </summary>
        public void GetDiagnostics()
        {
            m_eSelLockControl = eLockControlAttributes.ESGIP_LOCK_CONTROL_DIAG;
        }

        public eLockControlAttributes SelectedLockCommand
        {
            get { return m_eSelLockControl; }
        }



        protected override int GetMessageItemCT()
        {
            return 1;   // 1 Item, 1 Attribut
        }

        /// <summary>
        /// The result starts true, so unknown IDs return true. An exception, such as oData not
        /// being a byte array, returns false and is logged. The transaction-ID check has no else,
        /// so that ID is also passed to the switch below.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, Object oData, ushort iIndex)
        {
            bool bMapCompleted = true;
            try
            {
                // Convert Transaction ID
                if ((ushort)eGlobalAttributes.ESGIP_TRANS_ID == ID)
                {
                    byte[] btTransData = (byte[])oData;
                    object oTransactionID = TransactionID;
                    DeSerialize(ref btTransData, Marshal.SizeOf(TransactionID), TransactionID.GetType(), ref oTransactionID);
                    TransactionID = Convert.ToUInt32(oTransactionID);

                    bMapCompleted = true;
                }

                switch ((eLockControlAttributes)ID)
                {
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_NODE_ID:
                        {
                            // The ZAC node ID is two bytes. Receiving it does not change the
                            // selector.
                            byte[] btZacNodeID = (byte[])oData;
                            object oZacNodeID = m_ZacNodeID;
                            DeSerialize(ref btZacNodeID, Marshal.SizeOf(m_ZacNodeID), m_ZacNodeID.GetType(), ref oZacNodeID);
                            m_ZacNodeID = Convert.ToUInt16(oZacNodeID);
                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_STATUS:
                        {
                            // Request kinds set the selector from the received ID, so a decoded
                            // message reports what was asked through SelectedLockCommand.
                            m_eSelLockControl = (eLockControlAttributes)ID;
                            byte[] btZACStatus = (byte[])oData;
                            byte bZACStatus = 0;
                            object oZACStatus = bZACStatus;
                            // Marshal.SizeOf of a byte is 1, so one byte is read and cast to
                            // eZACStatus: 1 means accepted and 0 rejected.
                            DeSerialize(ref btZACStatus, Marshal.SizeOf(bZACStatus), bZACStatus.GetType(), ref oZACStatus);
                            bZACStatus = Convert.ToByte(oZACStatus);
                            m_eZACStatus = (eZACStatus)bZACStatus;

                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_BROADCAST_DOOR_LIST:
                        {
                            // The received list is copied into the shared device map and then
                            // handed to MapFromDeviceListMap. The selector is left as it was.
                            byte[] btBroadCastList = (byte[])oData;
                            m_DeviceMap.DeviceListMap = new byte[btBroadCastList.Length];
                            btBroadCastList.CopyTo(m_DeviceMap.DeviceListMap, 0);
                            MapFromDeviceListMap();
                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_GET_AUDIT:
                        {
                            m_eSelLockControl = (eLockControlAttributes)ID;
                            byte[] btNbrAudits = (byte[])oData;
                            object oNbrAudits = RequestNMostRecentLockAudits;
                            // Two bytes give the number of most recent audits requested.
                            DeSerialize(ref btNbrAudits, Marshal.SizeOf(RequestNMostRecentLockAudits), RequestNMostRecentLockAudits.GetType(), ref oNbrAudits);
                            RequestNMostRecentLockAudits = Convert.ToUInt16(oNbrAudits);
                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_REMOTE_CMD:
                        {
                            m_eSelLockControl = (eLockControlAttributes)ID;
                            // The payload layout is the one EncryptedRemoteCommand builds: a
                            // command byte followed by four time bytes.
                            DecryptRemoteCommand((byte[])oData);
                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_RESET_FACTORY:
                        {
                            m_eSelLockControl = (eLockControlAttributes)ID;
                            byte[] btResetToFactory = (byte[])oData;
                            object oResetToFactory = m_ResetToFactory;
                            // Four bytes give the reset key.
                            DeSerialize(ref btResetToFactory, Marshal.SizeOf(m_ResetToFactory), m_ResetToFactory.GetType(), ref oResetToFactory);
                            m_ResetToFactory = Convert.ToUInt32(oResetToFactory);
                        }
                        break;
                    case eLockControlAttributes.ESGIP_LOCK_CONTROL_DIAG:
                        // DIAG has no payload to read, so oData is ignored.
                        m_eSelLockControl = (eLockControlAttributes)ID;
                        RequestLockStatus = true;
                        break;
                    default:
                        break;
                }
            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_LockControl:MapFromAttributs failed: ", exp);
            }
            return bMapCompleted;
        }

        /// <summary>
        /// Only three cases produce data: ZAC_NODE_ID, which needs the selector to be ZAC_STATUS;
        /// the ID equal to the selector; and the broadcast list when it is populated. Any other ID
        /// returns false and leaves oData and AType untouched.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref Object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool bMapCompleted = true;
            try
            {
                if ((ushort)eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_NODE_ID == ID)
                {
                    if (eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_STATUS == m_eSelLockControl)
                    {
                        oData = m_ZacNodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                    }
                    else
                    {
                        bMapCompleted = false;
                    }
                }
                else if ((ushort)m_eSelLockControl == ID)
                {
                    switch (m_eSelLockControl)
                    {
                        case eLockControlAttributes.ESGIP_LOCK_CONTROL_DIAG:
                            {
                                // DIAG sends no value and is typed as no-data.
                                oData = null;
                                AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eLockControlAttributes.ESGIP_LOCK_CONTROL_GET_AUDIT:
                            {
                                oData = m_GetLockAudit;
                                AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eLockControlAttributes.ESGIP_LOCK_CONTROL_REMOTE_CMD:
                            {
                                // The payload is built fresh here, so its time bytes reflect when
                                // the attribute is mapped, not when RemoteCommand was called.
                                oData = EncryptedRemoteCommand();
                                AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eLockControlAttributes.ESGIP_LOCK_CONTROL_RESET_FACTORY:
                            {
                                oData = m_ResetToFactory;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                break;
                            }
                        case eLockControlAttributes.ESGIP_LOCK_CONTROL_ZAC_STATUS:
                            {
                                // Sent as one byte typed boolean: ACCEPTED gives 1 and REJECTED
                                // gives 0.
                                oData = (byte)m_eZACStatus;
                                AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                                break;
                            }
                        // A selector with no case here still returns true, with oData unchanged.
                        default:
                            break;
                    }
                }
                else if ((ushort)eLockControlAttributes.ESGIP_LOCK_CONTROL_BROADCAST_DOOR_LIST == ID)
                {
                    // The list is sent only when populated. MapBroadcastDeviceList fills
                    // m_DeviceMap.DeviceListMap first, and that array itself is returned.
                    if (IsBroadcastListPopulated())
                    {
                        MapBroadcastDeviceList();
                        oData = m_DeviceMap.DeviceListMap;
                        AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                    }
                    else
                    {
                        bMapCompleted = false;
                    }
                }
                else
                {
                    bMapCompleted = false;
                }
            }
            catch (Exception exp)
            {
                bMapCompleted = false;
                m_EventLog.LogError("XDHSP_LockControl:MapToAttributs failed: ", exp);
            }
            return bMapCompleted;
        }
    }
}
