using System;
using Symelor.Framework.Toolbox;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    /// <summary>
    /// Base of the message wrappers.
    /// </summary>
    [Serializable]
    public class M_DHSP
    {
    }

    /// <summary>
    /// Wraps one multi-segment protocol message for serialization and deserialization.
    /// </summary>
    [Serializable]
    public class M_uDHSP : M_DHSP
    {
        private uDHSP m_MsgObj;
        private ushort m_TotalNumberOfAttributs;

        [NonSerialized]
        private LogMessages m_EventLog;

        public M_uDHSP()
        {
            m_EventLog = new LogMessages("Wireless");
        }

        public M_uDHSP(eMultiSegmentMessageClass eMsg, eWirelessTechnology eWTech)
            : this()
        {
            if (uDHSP.CreateMessageClass(eMsg, eWTech, m_EventLog, ref m_MsgObj))
                m_MsgObj.MessageTime = DateTime.UtcNow;
        }

        public uDHSP GetMessage()
        {
            return m_MsgObj;
        }

        public eMultiSegmentMessageClass GetMessageClass()
        {
            return m_MsgObj.MessageClass;
        }

        public byte[] Serialize(bool bEncrypt = true)
        {
            return m_MsgObj.XSerialize(ref m_TotalNumberOfAttributs, bEncrypt);
        }

        /// <summary>
        /// Reads a copy of the buffer, so the caller's bytes are not decrypted in place.
        /// </summary>
        public bool DeSerialize(byte[] RecvBuf, bool bUseEncryption)
        {
            byte[] local = (byte[])RecvBuf.Clone();
            return uDHSP.XDeSerialize(local, bUseEncryption, m_EventLog, ref m_TotalNumberOfAttributs, ref m_MsgObj);
        }
    }
}
