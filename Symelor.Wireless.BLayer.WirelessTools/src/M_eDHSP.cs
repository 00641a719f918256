/*
 * Wraps one gateway-protocol message object together with its wire length, attribute count and
 * context values such as operator, site, door, device and gateway identifiers. A message object
 * comes into being in one of two ways: the message-class constructor creates and time-stamps it,
 * or DeSerialize rebuilds it from a received buffer. Serialize then turns the held object back
 * into bytes, and the accessors and ToString read from the same object. Every accessor except
 * GetMessage and ToString dereferences the message object, so one of those two paths has to run
 * first.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization.Formatters.Binary;
using Symelor.Framework.Toolbox;

#pragma warning disable 1591

namespace Symelor.Wireless.BLayer.WirelessTools
{
    #region M_eDHSP class - Data handling Messages
    /// <summary>
    /// This class presents all messages exchanged between Device and Gateway and vice versus.
    /// It describes OSGi "gateway protocol"
    /// </summary>
    [Serializable]
    public class M_eDHSP
    {
        #region data members

        /// <summary>
        /// Gives derived classes the log. The value is not checked for null, so passing null here
        /// leaves later logging without a target.
        /// </summary>
        protected LogMessages LogEvent
        {
            get
            {
                return m_EventLog;
            }
            set
            {
                m_EventLog = value;
            }
        }

        /// <summary>
        /// Stays null until SetMessageClass or DeSerialize succeeds. GetMessageType,
        /// GetMessageClass and Serialize throw NullReferenceException while it is null.
        /// </summary>
        eDHSP m_MsgObj;

        /// <summary>
        /// Updated only by DeSerialize and Serialize, so it reflects the last buffer handled rather
        /// than the current object state.
        /// </summary>
        uint m_TotalMsgLength;

        /// <summary>
        /// Filled by reference from XDeSerialize or XSerialize and shown by ToString.
        /// </summary>
        ushort m_TotalNumberOfAttributs;
        /// <summary>
        /// Excluded from binary serialization, so a deserialized instance has a null log until
        /// LogEvent is assigned.
        /// </summary>
        [NonSerialized] private LogMessages m_EventLog;

        /// <summary>
        /// Indicate startup sequence is in progress, so we ignore items such as DELETE command
        /// </summary>
        [NonSerialized] private bool m_OnStartUp;

        public bool OnStartUp
        {
            get { return m_OnStartUp; }
            set { m_OnStartUp = value; }
        }

        private int m_CodeCount = 0;


        public int CodeCount
        {
            get
            {
                return m_CodeCount;
            }
            set
            {
                m_CodeCount = value;
            }
        }
        int m_uiOperatorID;

        public int OperatorID
        {
            get
            {
                return m_uiOperatorID;
            }
            set
            {
                m_uiOperatorID = value;
            }
        }


        string m_sOperatorName = string.Empty;

        public string OperatorName
        {
            get
            {
                return m_sOperatorName;
            }
            set
            {
                m_sOperatorName = value;
            }
        }

        int m_SiteID;

        public int SiteID
        {
            get
            {
                return m_SiteID;
            }
            set
            {
                m_SiteID = value;
            }
        }

        private int m_DoorID;

        public int DoorID
        {
            get
            {
                return m_DoorID;
            }
            set
            {
                m_DoorID = value;
            }
        }


        string m_DoorName = string.Empty;

        string m_SiteName = string.Empty;

        string m_TimeZoneID = "";

        public string SiteName
        {
            get { return m_SiteName; }
            set { m_SiteName = value; }
        }

        public string DoorName
        {
            get { return m_DoorName; }
            set { m_DoorName = value; }
        }

        /// <summary>
        /// The binary formatter runs no initializers or constructors, so after binary
        /// deserialization this reads false, not true.
        /// </summary>
        [NonSerialized]
        public bool RequestStatusAllReport = true;

        private byte[] m_EcodeLockSerialNumber;

        public byte[] EcodeLockSerialNumber
        {
            get
            {
                return m_EcodeLockSerialNumber;
            }
            set
            {
                m_EcodeLockSerialNumber = value;
            }
        }

        uint m_DeviceID;

        public uint DeviceID
        {
            get
            {
                return m_DeviceID;
            }
            set
            {
                m_DeviceID = value;
            }
        }

        public string TimeZoneID
        {
            get { return m_TimeZoneID; }
            set { m_TimeZoneID = value; }
        }

        public int GatewayID { get; set; }

        #endregion

        #region constructors
        /// <summary>
        /// Creates a "Wireless" log but no message object; DeSerialize must supply it.
        /// </summary>
        public M_eDHSP()
        {
            Init();
            m_EventLog = new LogMessages("Wireless");
        }

        public M_eDHSP(eMessageClass eMsg)
        {
            Init();
            m_EventLog = new LogMessages("Wireless");
            SetMessageClass(eMsg);
        }

        /// <summary>
        /// Skips Init and creates no log of its own, so passing null leaves the log unset. The
        /// message object also stays null.
        /// </summary>
        public M_eDHSP(LogMessages inEventLog)
        {
            if (inEventLog != null)
            {
                m_EventLog = inEventLog;
            }
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Returns exactly the result of HexEncoding.CompareByteArrays for the two arrays.
        /// </summary>
        public static bool CompArrays(byte[] a1, byte[] a2)
        {
            if (HexEncoding.CompareByteArrays(a1, a2))
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Empty hook that derived classes override; only the first two constructors call it.
        /// </summary>
        protected virtual void Init()
        {

        }


        /// <summary>
        /// Returns an empty string when no message object exists. Otherwise it builds one
        /// newline-terminated line per field, with the gateway unique ID rendered through Hex as
        /// display text.
        /// </summary>
        public override string ToString()
        {
            string s = string.Empty;

            if (m_MsgObj != null)
            {
                s += "Message Type =" + m_MsgObj.MessageClass + "\n";
                s += "Message Length =" + m_TotalMsgLength + "\n";
                s += "# of Attributs =" + m_TotalNumberOfAttributs + "\n";
                s += "Device Type =" + m_MsgObj.DeviceType + "\n";
                s += "Message Time =" + m_MsgObj.MessageTime.ToShortDateString() + " " + m_MsgObj.MessageTime.ToLongTimeString() + "\n";
                s += "Duration (minutes) =" + m_MsgObj.MessageTTL + "\n";
                Hex h = new Hex();
                string ss = string.Empty;
                h.ConvertByteArrayToHexDisplayString(m_MsgObj.GatewayUniqueID, ref ss);
                s += "Gateway Unique ID =" + ss + "\n";
                s += "Priority =" + m_MsgObj.Priority + "\n";
                s += "Transaction ID =" + m_MsgObj.TransactionID + "\n";
            }
            return s;
        }

        /// <summary>
        /// Copies the received bytes into a buffer sized to their length, so the parser works on
        /// its own copy. It then lets XDeSerialize replace the message object and the attribute
        /// count by reference. A null buffer throws at the Length read. A 40-byte buffer sets the
        /// length to 40 even if parsing then fails.
        /// </summary>
        public bool DeSerialize(byte[] RecvBuf, bool bUseEncryption)
        {
            m_TotalMsgLength = (uint)RecvBuf.Length;

            byte[] BufLocal = new byte[m_TotalMsgLength];
            RecvBuf.CopyTo(BufLocal, 0);

            return eDHSP.XDeSerialize(BufLocal, bUseEncryption, m_EventLog, ref m_TotalNumberOfAttributs, ref m_MsgObj);

        }

        /// <summary>
        /// The length is taken from the produced buffer, so it matches what is sent. The attribute
        /// count comes back from XSerialize.
        /// </summary>
        public byte[] Serialize(bool bEncrypt)
        {
            byte[] buffer = m_MsgObj.XSerialize(ref m_TotalNumberOfAttributs, bEncrypt);
            m_TotalMsgLength = Convert.ToUInt32(buffer.Length);
            return buffer;
        }

        public eDHSP GetMessage()
        {
            return m_MsgObj;
        }
        public System.Type GetMessageType()
        {
            return m_MsgObj.GetType();
        }

        public eMessageClass GetMessageClass()
        {
            return m_MsgObj.MessageClass;
        }

        /// <summary>
        /// The time is stamped in UTC only when CreateMessageClass reports success. On failure the
        /// message object keeps whatever value CreateMessageClass left in it.
        /// </summary>
        private void SetMessageClass(eMessageClass eMsg)
        {
            if (eDHSP.CreateMessageClass(eMsg, m_EventLog, ref m_MsgObj))
            {
                m_MsgObj.MessageTime = DateTime.UtcNow;
            }
        }


        #endregion
        #region private methods
        private static void LogExceptionMsg(Exception e)
        {
        }
        #endregion
    }

    #endregion
}
