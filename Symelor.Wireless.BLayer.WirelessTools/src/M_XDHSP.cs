using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools {
    /// <summary>
    /// Wraps a single wireless protocol message object and handles its
    /// serialization, deserialization and textual description.
    /// </summary>
    [Serializable]
    public class M_XDHSP: M_DHSP {
        /// <summary>
        /// The body is empty, so any exception passed here is dropped.
        /// </summary>
        private static void LogExceptionMsg(System.Exception e) {

        }

        //data elements
        private XDHSP m_MsgObj;
        /// <summary>
        /// Set by both DeSerialize and Serialize, and shown by ToString.
        /// </summary>
        private UInt32 m_TotalMsgLength;
        private ushort m_TotalNumberOfAttributs;

        /// <summary>
        /// The log is not serialized, so it is null after deserialization until it is assigned
        /// again.
        /// </summary>
        [NonSerialized]
        private Symelor.Framework.Toolbox.LogMessages m_EventLog;
  
        protected Symelor.Framework.Toolbox.LogMessages LogEvent 
        {
            get { return m_EventLog;}
            set { m_EventLog = value; }
        }
        private UInt32 m_uiOperatorID = 0;
        public UInt32 OperatorID
        {
            get { return m_uiOperatorID; }
            set { m_uiOperatorID = value; }
        }

        private string m_sOperatorName = String.Empty;
        public string OperatorName
        {
            get { return m_sOperatorName; }
            set { m_sOperatorName = value; }
        }
        /// <summary>
        /// Because the field is NonSerialized, it comes back as false after binary deserialization,
        /// not true.
        /// </summary>
        [NonSerialized]
        public bool RequestStatusAllReport = true; // create Request All Report also

        public M_XDHSP() {
            Init();
           m_EventLog= new LogMessages("Wireless");
        }
        
        public M_XDHSP(eMessageClass eMsg)
        {
            Init();
           m_EventLog= new LogMessages("Wireless");
            SetMessageClass(eMsg);
        }

        /// <summary>
        /// This constructor calls neither Init nor SetMessageClass, so no message object exists
        /// yet. If the log passed in is null, m_EventLog stays null.
        /// </summary>
        public M_XDHSP(Symelor.Framework.Toolbox.LogMessages inEventLog)
        {
            if (inEventLog != null)
                m_EventLog = inEventLog;
        }

        /// <summary>
        /// This function returns true if the two arrays are the same.
        /// </summary>
        public static bool CompArrays(byte[] a1, byte[] a2) {
            // Comparison of the two arrays is left entirely to HexEncoding.CompareByteArrays.
            if (HexEncoding.CompareByteArrays(a1,a2))
                return true;
            return false;
        }
        
        protected virtual void Init()
        {
        }

        /// <summary>
        /// Returns an empty string when no message is wrapped.
        /// </summary>
        public override string ToString()
        {
            string strData = String.Empty;
            if(m_MsgObj != null)
            {
                strData += "Message Type =" + m_MsgObj.MessageClass.ToString() + System.Environment.NewLine;
                strData += "Message Length =" + m_TotalMsgLength.ToString() + System.Environment.NewLine;
                strData += "# of Attributs =" + m_TotalNumberOfAttributs.ToString() + System.Environment.NewLine;
                strData += "Gateway ID =" + m_MsgObj.GatewayID.ToString() + System.Environment.NewLine;
                strData += "Device ID =" + m_MsgObj.DeviceID.ToString() + System.Environment.NewLine;
                strData += "Device Type =" + m_MsgObj.DeviceType.ToString() + System.Environment.NewLine;
                strData += "Message Time =" + m_MsgObj.MessageTime.ToShortDateString() + " " + 
                    m_MsgObj.MessageTime.ToLongTimeString() + System.Environment.NewLine;
                strData += "Duration (minutes) =" + m_MsgObj.MessageTTL.ToString() + System.Environment.NewLine;
                Hex hex = new Hex();
                string buffer = String.Empty;
                // GatewayUniqueID is shown as a hex display string rather than as raw bytes.
                hex.ConvertByteArrayToHexDisplayString(m_MsgObj.GatewayUniqueID, ref buffer);
                strData += "Gateway Unique ID =" + buffer + System.Environment.NewLine;
                strData += "Priority =" + m_MsgObj.Priority.ToString() + System.Environment.NewLine;
                strData += "Transaction ID =" + m_MsgObj.TransactionID.ToString() + System.Environment.NewLine;
            }
 
            return strData;
        }

        /// <summary>
        /// This function will create a message from the byte array RecvBuf.
        /// This is done by determining the message type and then creating the
        /// object that represents that message from the byte array.  If this
        /// function returns a valid object, it will return true else false.
        /// </summary>
        public bool DeSerialize(byte[] RecvBuf, bool bUseEncryption)
        {
        
            // A null RecvBuf throws here. The length recorded is the received length, not the
            // length after any decryption.
            m_TotalMsgLength = (uint)RecvBuf.Length;
            // XDeSerialize is given a private copy, so the caller's buffer is never passed to it.
            byte[] RecvBufTemp = new byte[m_TotalMsgLength];
            RecvBuf.CopyTo(RecvBufTemp, 0);
            return XDHSP.XDeSerialize(RecvBufTemp, bUseEncryption, 
                m_EventLog, out m_TotalNumberOfAttributs, out m_MsgObj);
        }

        /// <summary>
        /// This function will serialize the object m_MsgObj into a byte buffer.
        /// It will first call the serialize function of the message object m_MsgObj,
        /// it will then set the m_TotalMsgLengh to the value returned by the call to
        /// m_MsgObj.Serialize.  It will then return that byte buffer to the caller.
        /// </summary>
        public byte[] Serialize(bool bEncrypt)
        {
            //1.  Use msg obj to serialize itself out.
            byte[] msgBuf = m_MsgObj.XSerialize(out m_TotalNumberOfAttributs, bEncrypt);
            //2.  Set the message length to the number of bytes returned by that call above.
            m_TotalMsgLength = Convert.ToUInt32(msgBuf.Length);
            //3.   Return the msg buf.
            return msgBuf;
        }

        /// <summary>
        /// Returns null until a message has been created or deserialized.
        /// </summary>
        public XDHSP GetMessage()
        {
           
            return m_MsgObj;
        }

        /// <summary>
        /// Throws NullReferenceException when no message is wrapped.
        /// </summary>
        public Type GetMessageType()
        {
           
            return m_MsgObj.GetType();
        }

        public eMessageClass GetMessageClass()
        {
           
            return m_MsgObj.MessageClass;
        }

 		// Conversion Helper Functions

        // Update the message class and information from the "real"
        // message in the main class entity.
        private void SetMessageClass(eMessageClass eMsg)
        {
            // The message object is replaced through ref, and the current m_EventLog is handed to
            // the new message.
            XDHSP.CreateMessageClass(eMsg, m_EventLog, ref m_MsgObj);
        }
    }
}
