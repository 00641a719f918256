/*
 * Holds one lock-control exchange, either a request to a lock or its response: ZAC status and node
 * ID, a diagnostics request, an audit request by event count or by date range, and code-exception
 * PIN, action, parameter and user level. Public calls and MapFromAttributs record the selected
 * command in m_eSelLockControl and the audit mode in m_AuditActionType. MapToAttributs reads those
 * two fields, plus whether a code-exception action is set, to decide which attribute IDs are
 * answered with data and which return false. The order of the setup calls therefore decides what
 * gets sent.
 */
using System;
using System.Security.Cryptography;
using System.Web;
using System.Xml.XPath;
using System.Xml.Serialization;

using System.Runtime.InteropServices;


using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    [Serializable()]
    public class eDHSP_LockControl : eDHSP
    {

        #region Enums

        /// <summary>
        /// 0xFF is the default before any status is known; the byte value is sent and received as
        /// is.
        /// </summary>
        public enum eZACStatus
        {
            OSGIP_ZAC_REJECTED = 0x00,
            OSGIP_ZAC_ACCEPTED = 0x01,
            OSGIP_ZAC_NONE = 0XFF

        }

        public enum eLockControlAttributes
        {
            OSGIP_LOCK_CONTROL_ZAC_STATUS = 0x1100,        //permission/Status
            OSGIP_LOCK_CONTROL_ZAC_NODE_ID = 0x1101,               //IPV6 Address of the ZAC node.
            OSGIP_LOCK_CONTROL_DIAG = 0x1102,              //Read Lock Diag Blob and Status... ZDIAG
            OSGIP_LOCK_CONTROL_GET_AUDIT = 0x1103,         //integer, number of most recent audit events, or 0

            OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PIN = 0x1104,   //octet string PIN #
            OSGIP_LOCK_CONTROL_CODE_EXCEPTION_ACTION = 0x1105,        //8 bit enum  NONE, extend stay date and time, cancel code
            OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PARAM = 0x1106,        //Code extension hours for extend stay code exception action
            OSGIP_LOCK_CONTROL_CODE_EXCEPTION_USERLEVEL = 0x1107,   //16 bit integer User Level

            OSGIP_LOCK_CONTROL_GET_AUDIT_START_TIME = 0x1108,    //32 bit UTC Time number
            OSGIP_LOCK_CONTROL_GET_AUDIT_END_TIME = 0x1109,    //32 bit UTC Time number

            OSGIP_LOCK_CONTROL_NONE = 0x0000
        }

        public enum eCodeExceptionAction
        {
            NONE = 0x00,
            EXTEND_STAY = 0x01,
            CANCEL_CODE = 0x02
        }

        /// <summary>
        /// The command value fills the first byte of the buffer built by EncryptedRemoteCommand and
        /// read by DecryptRemoteCommand.
        /// </summary>
        public enum eRemoteLockCommand
        {
            OSGIP_REMOTE_NONE = 0x00,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_SYSTEM_LOCK")]
            OSGIP_REMOTE_SYSTEM_LOCK = 0x01,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_SYSTEM_PASSAGE")]
            OSGIP_REMOTE_SYSTEM_PASSAGE = 0x02,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_SYSTEM_DEFAULT_TO_NORMAL")]
            OSGIP_REMOTE_SYSTEM_DEFAULT_TO_NORMAL = 0x03,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_UNLOCK")]
            OSGIP_REMOTE_UNLOCK = 0x04,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_LOCATE")]
            OSGIP_REMOTE_LOCATE = 0x05,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_PASSAGE")]
            OSGIP_REMOTE_PASSAGE = 0x06,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_LOCK")]
            OSGIP_REMOTE_LOCK = 0x07,
            [StringValue("eRemoteLockCommand.OSGIP_REMOTE_CANCEL_PASSAGE_LOCK")]
            OSGIP_REMOTE_CANCEL_PASSAGE_LOCK = 0x08
        }
        #endregion

        #region public variables

        /// <summary>
        /// Chooses which audit attributes MapToAttributs answers: the count for ByNumberOfEvents,
        /// the start and end times for BySelectedDates, and neither for None.
        /// </summary>
        public enum eAuditActionType
        {
            None = 0,
            ByNumberOfEvents = 1,
            BySelectedDates = 2
        }

        #endregion

        #region Variables
        private eZACStatus m_eZACStatus = eZACStatus.OSGIP_ZAC_NONE;
        private ushort m_ZacNodeID;

        private eRemoteLockCommand m_eRemoteLockCommand;
        private byte[] m_LockRemoteRequest;

        private eCodeExceptionAction m_eCodeExceptionAction;
        private uint m_CodeExceptionParam;
        /// <summary>
        /// Six bytes by default, but the setter and the incoming PIN attribute replace the array
        /// with one of any length.
        /// </summary>
        private byte[] m_CodeExceptionPIN = new byte[6]; //octet string PIN #
        private ushort m_CodeExceptionUserLevel;
        private eAuditActionType m_AuditActionType;
        private ushort m_GetLockAudit;

        private uint m_AuditStartDateTime;
        private uint m_AuditEndDateTime;
        private uint m_ResetToFactory;

        private bool m_bLockStatus;

        /// <summary>
        /// Starts as OSGIP_LOCK_CONTROL_NONE, the enum's zero value, so MapToAttributs answers no
        /// selected command until one is chosen.
        /// </summary>
        private eLockControlAttributes m_eSelLockControl;
        #endregion

        #region BaseClass implementation

        /// <summary>
        /// Enum.GetValues sorts by value, so NONE (0) comes first, followed by 0x1100 to 0x1109; no
        /// reordering is applied here.
        /// </summary>
        protected override Array ClassAttributeEnumType()
        {
            return Enum.GetValues(typeof(eLockControlAttributes));
        }
        #endregion

        #region Constructors

        public eDHSP_LockControl(eMessageClass eMessageID): base(eMessageID)
        {
            Init();
        }
        #endregion Constructors

        #region Initialization functions
        /// <summary>
        /// base.Init comes first; only the audit mode is reset here, and the other fields keep
        /// their initializers or defaults.
        /// </summary>
        protected override void Init()
        {
            base.Init();
            m_AuditActionType = eAuditActionType.None;
        }
        #endregion Initialization functions

        #region Public functions and properties

        //Responses
        public void ZACResponse(eZACStatus aZACStatus, ushort ZacNodeID)
        {
            // Selecting ZAC_STATUS is what lets MapToAttributs return both the status and the node
            // ID attributes.
            ZACAuthenticated = aZACStatus;

            m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_STATUS;
            m_ZacNodeID = ZacNodeID;
        }

        public eZACStatus ZACAuthenticated
        {
            get { return m_eZACStatus; }
            set { m_eZACStatus = value; }
        }

        /// <summary>
        /// Reads the same field as ZACAuthenticated, without a setter.
        /// </summary>
        public eZACStatus SelectedZACStatus
        {
            get { return m_eZACStatus; }
        }

        public ushort ZACNodeID
        {
            get { return m_ZacNodeID; }
        }

        /// <summary>
        /// Same field as RequestNMostRecentLockAudits.
        /// </summary>
        public ushort SelectedNbrAudits
        {
            get { return m_GetLockAudit; }
        }

        public uint SelectedResetToFactory
        {
            get
            { return m_ResetToFactory; }
        }

        public eRemoteLockCommand SelectedRemoteCommand
        {
            get
            { return m_eRemoteLockCommand; }
        }

        public uint CodeExceptionParam
        {
            get { return m_CodeExceptionParam; }
            set { m_CodeExceptionParam = value; }
        }
        public ushort CodeExceptionUserLevel
        {
            get { return m_CodeExceptionUserLevel; }
            set { m_CodeExceptionUserLevel = value; }
        }
        /// <summary>
        /// An action other than NONE is what makes MapToAttributs answer the four code-exception
        /// attributes when they are not the selected command.
        /// </summary>
        public eCodeExceptionAction CodeExceptionAction
        {
            get { return m_eCodeExceptionAction; }
            set { m_eCodeExceptionAction = value; }
        }

        /// <summary>
        /// Byte 0 holds the command and bytes 1 to 4 a 32-bit time. A shorter buffer leaves the
        /// missing time bytes zero, so a three-byte input [c, a, b] decodes from [a, b, 0, 0]. A
        /// null or empty buffer changes nothing.
        /// </summary>
        private void DecryptRemoteCommand(byte[] bValue)
        {
            if (bValue != null && bValue.Length > 0)
            {
                m_eRemoteLockCommand = (eRemoteLockCommand)bValue[0];
                //Concat DateTime value
                uint DateTimeIN = 0;
                byte[] BA_Data = new byte[4];
                for (int i = 0; i < 4 && bValue.Length > 1 + i; i++)
                {
                    BA_Data[i] = bValue[1 + i];
                }
                object val = DateTimeIN;
                DeSerialize(ref BA_Data, Marshal.SizeOf(DateTimeIN), DateTimeIN.GetType(), ref val);
                DateTimeIN = (uint)val;

                ConvertToDateTime(DateTimeIN);
            }
        }
        /// <summary>
        /// Builds the five-byte layout that DecryptRemoteCommand reads: the command byte, then the
        /// four bytes of the current local time converted by ConvertDateTimeToZCL and serialized as
        /// a uint.
        /// </summary>
        private byte[] EncryptedRemoteCommand()
        {
            uint DateTimeNow = ConvertDateTimeToZCL(System.DateTime.Now);
            byte[] bRet = new byte[5];
            bRet[0] = (byte)m_eRemoteLockCommand;

            object val = DateTimeNow;
            // Marshal.SizeOf of a uint is 4, matching the four bytes copied into bRet[1] to
            // bRet[4].
            byte[] BA_Data = Serialize(val, Marshal.SizeOf(DateTimeNow));

            for (int i = 0; i < 4; i++)
            {
                bRet[i + 1] = BA_Data[i];
            }

            return bRet;
        }

        public void RemoteCommand(eRemoteLockCommand aRemLockCmd)
        {
        }

        /// <summary>
        /// Both the selection and the ByNumberOfEvents mode are needed, because MapToAttributs
        /// returns the count only when the requested ID is GET_AUDIT and both are set. For example,
        /// GetMostRecentAudits(10) followed by MapToAttributs with 0x1103 yields 10 as an INT16U.
        /// </summary>
        public void GetMostRecentAudits(ushort NbrOfAudits)
        {
            m_GetLockAudit = NbrOfAudits;
            m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT;
            m_AuditActionType = eAuditActionType.ByNumberOfEvents;
            return;
        }

        /// <summary>
        /// The selection is not changed, so the times are returned through the fallback branch of
        /// MapToAttributs, and only while no code-exception action is set. Called after
        /// GetMostRecentAudits, it switches the mode, so a request for GET_AUDIT then returns
        /// false.
        /// </summary>
        public void SetAuditDateTime(uint startDateTime, uint endDateTime)
        {
            m_AuditStartDateTime = startDateTime;
            m_AuditEndDateTime = endDateTime;
            m_AuditActionType = eAuditActionType.BySelectedDates;
        }

        public uint AuditStartDateTime
        {
            get { return m_AuditStartDateTime; }
        }

        public uint AuditEndDateTime
        {
            get { return m_AuditEndDateTime; }
        }

        public eAuditActionType AuditActionType
        {
            get { return m_AuditActionType; }
        }

        /// <summary>
        /// Setting the count here does not select GET_AUDIT or set the audit mode, unlike
        /// GetMostRecentAudits.
        /// </summary>
        public ushort RequestNMostRecentLockAudits
        {
            get { return m_GetLockAudit; }
            set { m_GetLockAudit = value; }
        }

        /// <summary>
        /// Factory reset
        /// </summary>
        public void FactoryReset(UInt32 aMagicKey)
        {
            return;
        }

        uint ResetToFactory
        {
            get { return m_ResetToFactory; }
            set { m_ResetToFactory = value; }
        }

        /// <summary>
        /// MapToAttributs then answers the DIAG ID with null data and the no-data attribute type.
        /// </summary>
        public void GetDiagnostics()
        {
            m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_DIAG;
        }

        bool RequestLockStatus
        {
            get { return this.m_bLockStatus; }
            set { this.m_bLockStatus = value; }
        }

        /// <summary>
        /// The getter and setter pass the array reference itself, so a caller's changes to the
        /// array show up in the stored PIN.
        /// </summary>
        public byte[] CodeExceptionPIN
        {
            get
            {
                return m_CodeExceptionPIN;
            }
            set
            {
                m_CodeExceptionPIN = value;
            }
        }

        public eLockControlAttributes SelectedLockCommand
        {
            get
            {
                return m_eSelLockControl;
            }
        }

        byte[] LockRemoteRequest
        {
            get
            {
                return m_LockRemoteRequest;

            }
            set
            {
                m_LockRemoteRequest = value;

            }
        }
        #endregion

        #region DHSP Implementation

        protected override int GetMessageItemCT()
        {
            return 1;
        }

        #endregion DHSP Implementation

        #region Overrides

        /// <summary>
        /// Unlike the lock configuration class, the transaction ID check has no else, so the switch
        /// still runs afterwards. Unknown IDs fall to default and return true; a failed cast or
        /// decode is logged and returns false.
        /// </summary>
        protected override bool MapFromAttributs(ushort ID, object oData, ushort iIndex)
        {
            bool B_ret = true;

            try
            {
                if ((ushort)eTransportAttributes.hdi_TransactionID == ID)
                {
                    byte[] BA_Data = (byte[])oData;
                    object val = this.TransactionID;
                    DeSerialize(ref BA_Data, Marshal.SizeOf(TransactionID), this.TransactionID.GetType(), ref val);
                    this.TransactionID = Convert.ToUInt32(val);
                    B_ret = true;
                }

                switch ((eLockControlAttributes)ID)
                {
                    // The selection is set before decoding, so it stays changed even if the decode
                    // throws.
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_STATUS:       //permission/Status
                        m_eSelLockControl = (eLockControlAttributes)ID;
                        {
                            byte[] BA_Data = (byte[])oData;
                            byte bVal = 0;
                            object val = bVal;
                            // One byte is decoded, and any value, even one outside eZACStatus, is
                            // stored after the cast.
                            DeSerialize(ref BA_Data, Marshal.SizeOf(bVal), bVal.GetType(), ref val);
                            bVal = Convert.ToByte(val);

                            m_eZACStatus = (eZACStatus)bVal;

                        }
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_NODE_ID:               //IPV6 Address of the ZAC node.
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = m_ZacNodeID;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(m_ZacNodeID), m_ZacNodeID.GetType(), ref val);
                            // The node ID is decoded as two bytes into a ushort.
                            this.m_ZacNodeID = Convert.ToUInt16(val);
                        }
                        break;
                    // oData is not read for a diagnostics request; only the selection and the
                    // lock-status flag change.
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_DIAG:              //Read Lock Diag Blob and Status... ZDIAG
                        m_eSelLockControl = (eLockControlAttributes)ID;

                        RequestLockStatus = true;
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT:         //integer, number of most recent audit events
                        // The count is decoded as a two-byte ushort, but the audit mode is not
                        // set. With the mode still None, MapToAttributs afterwards returns false
                        // for GET_AUDIT.
                        m_eSelLockControl = (eLockControlAttributes)ID;
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = this.RequestNMostRecentLockAudits;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(RequestNMostRecentLockAudits), RequestNMostRecentLockAudits.GetType(), ref val);
                            this.RequestNMostRecentLockAudits = Convert.ToUInt16(val);
                        }
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PIN:   //octet string PIN.
                        {
                            // The PIN and ACTION attributes clear the selection to NONE; the PIN
                            // array is stored without a copy.
                            m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_NONE;
                            byte[] BA_Data = (byte[])oData;
                            this.CodeExceptionPIN = BA_Data;
                        }
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_ACTION:        //8 bit enum  NONE, extend stay date and time, cancel code.
                        {
                            m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_NONE;
                            byte[] BA_Data = (byte[])oData;
                            byte bVal = 0;
                            object val = bVal;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(bVal), bVal.GetType(), ref val);
                            bVal = Convert.ToByte(val);

                            this.m_eCodeExceptionAction = (eCodeExceptionAction)bVal;
                        }
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PARAM:        //Code extension hours for extend stay code exception action.
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = this.m_CodeExceptionParam;
                            // The parameter is a four-byte uint, decoded the same way as the other
                            // numeric attributes.
                            DeSerialize(ref BA_Data, Marshal.SizeOf(m_CodeExceptionParam), m_CodeExceptionParam.GetType(), ref val);
                            this.m_CodeExceptionParam = Convert.ToUInt32(val);
                        }
                        break;
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_USERLEVEL:   //16 bit integer User Level
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = this.m_CodeExceptionUserLevel;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(m_CodeExceptionUserLevel), m_CodeExceptionUserLevel.GetType(), ref val);
                            this.m_CodeExceptionUserLevel = Convert.ToUInt16(val);
                        }
                        break;

                    // Only the start time sets the BySelectedDates mode and clears the selection;
                    // the end-time case below just stores its value.
                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT_START_TIME:         //32 bit UTC Time number.... audit start date-time
                        m_eSelLockControl = eLockControlAttributes.OSGIP_LOCK_CONTROL_NONE;
                        m_AuditActionType = eAuditActionType.BySelectedDates;
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = m_AuditStartDateTime;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(m_AuditStartDateTime), this.m_AuditStartDateTime.GetType(), ref val);
                            this.m_AuditStartDateTime = Convert.ToUInt32(val);
                            B_ret = true;
                        }
                        break;

                    case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT_END_TIME:         //32 bit UTC Time number.... audit end date-time
                        {
                            byte[] BA_Data = (byte[])oData;
                            object val = m_AuditEndDateTime;
                            DeSerialize(ref BA_Data, Marshal.SizeOf(m_AuditEndDateTime), this.m_AuditEndDateTime.GetType(), ref val);
                            // Storing the end time alone leaves the audit mode as it was, so the
                            // time is returned only once a start time or SetAuditDateTime has set
                            // BySelectedDates.
                            this.m_AuditEndDateTime = Convert.ToUInt32(val);
                            B_ret = true;
                        }
                        break;
                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                B_ret = false;
                m_EventLog.LogError("eDHSP_LockControl:MapFromAttributs failed: ", ex);
            }
            return B_ret;
        }
        /// <summary>
        /// The checks run in order: the node ID, only while ZAC status is selected; then the
        /// selected command when its ID is requested; otherwise the code-exception attributes while
        /// an action other than NONE is set; otherwise the audit times in date mode. Anything else
        /// returns false, and exceptions are logged and return false.
        /// </summary>
        protected override bool MapToAttributs(ushort ID, ref object oData, ref eAttributeTypes AType, ushort iIndex)
        {
            bool B_ret = true;

            try
            {
                // This check runs before the selection match, so a request for the node ID never
                // reaches the switch below.
                if ((ushort)eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_NODE_ID == ID)
                {
                    if (m_eSelLockControl == eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_STATUS)
                    {
                        oData = this.m_ZacNodeID;
                        AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                    }
                    else
                        B_ret = false;
                }
                else
                {
                    // The else branches below attach to this if, so they run only when the
                    // requested ID differs from the selected command.
                    if ((int)m_eSelLockControl == ID)
                        switch (m_eSelLockControl)
                        {
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_STATUS:       //permission/Status
                                oData = (byte)m_eZACStatus;
                                // The status goes out as a single byte (0x00, 0x01 or 0xFF) tagged
                                // with the boolean attribute type.
                                AType = eAttributeTypes.ZCL_BOOLEAN_ATTRIBUTE_TYPE;
                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_ZAC_NODE_ID:               //IPV6 Address of the ZAC node.
                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_DIAG:              //Read Lock Diag Blob and Status... ZDIAG
                                oData = null;
                                AType = eAttributeTypes.ZCL_NO_DATA_ATTRIBUTE_TYPE;

                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT:         //integer, number of most recent audit events, or 0
                                // Only ByNumberOfEvents returns the count; None or BySelectedDates
                                // makes this ID return false.
                                if (AuditActionType != eAuditActionType.None)
                                {
                                    if (AuditActionType == eAuditActionType.ByNumberOfEvents)
                                        if (ID == (ushort)eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT)
                                        {
                                            oData = this.m_GetLockAudit;
                                            AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                                        }
                                        else
                                            B_ret = false;
                                    else
                                        B_ret = false;
                                }
                                else
                                    B_ret = false;
                                break;
                            // With no command selected, a request for ID 0 returns false.
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_NONE:
                                B_ret = false;
                                break;

                            default:
                                break;
                        }
                    else if ((int)m_eCodeExceptionAction != 0)
                    {
                        switch ((eLockControlAttributes)ID)
                        {
                            // The PIN is returned by reference as an octet string.
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PIN:   //octet string PIN.
                                oData = this.CodeExceptionPIN;
                                AType = eAttributeTypes.ZCL_OCTET_STRING_ATTRIBUTE_TYPE;
                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_ACTION:        //8 bit enum  NONE, extend stay date and time, cancel code.
                                oData = (byte)m_eCodeExceptionAction;
                                AType = eAttributeTypes.ZCL_INT8U_ATTRIBUTE_TYPE;
                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_PARAM:        //Code extension hours for extend stay code exception action.
                                oData = this.m_CodeExceptionParam;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                break;
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_CODE_EXCEPTION_USERLEVEL:   //16 bit integer User Level
                                oData = this.m_CodeExceptionUserLevel;
                                AType = eAttributeTypes.ZCL_INT16U_ATTRIBUTE_TYPE;
                                break;
                            default:
                                B_ret = false;
                                break;
                        }
                    }
                    else if (m_AuditActionType == eAuditActionType.BySelectedDates)
                    {
                        switch ((eLockControlAttributes)ID)
                        {
                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT_START_TIME:         //32 bit UTC Time number.... audit start date-time
                                oData = this.m_AuditStartDateTime;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                break;

                            case eLockControlAttributes.OSGIP_LOCK_CONTROL_GET_AUDIT_END_TIME:         //32 bit UTC Time number.... audit End date-Time
                                oData = this.m_AuditEndDateTime;
                                AType = eAttributeTypes.ZCL_INT32U_ATTRIBUTE_TYPE;
                                break;

                            default:
                                B_ret = false;
                                break;
                        }
                    }
                    else
                        B_ret = false;
                }
            }
            catch (Exception ex)
            {
                B_ret = false;
                m_EventLog.LogError("eDHSP_LockControl:MapToAttributs failed: ", ex);
            }
            return B_ret;

        }
        #endregion Overrides
    }
}
