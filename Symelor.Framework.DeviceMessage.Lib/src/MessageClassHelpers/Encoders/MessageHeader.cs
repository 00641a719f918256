/*
 * Keeps one process-wide set of message header values, reached through Instance, which creates the
 * object on first access inside a lock so that racing first callers share it. Property reads and
 * writes take no lock, and every caller sees the others' changes.
 */
using System;

namespace Symelor.Framework.DeviceMessage.Lib.MessageClassHelpers.Encoders
{
    public class MessageHeader
    {
        private static MessageHeader m_instance = null;

        // This is a lock object for thread synchronization
        private static readonly object padlock = new object();

        private eSymelorLodgingDeviceTypes _deviceType;

        public static MessageHeader Instance
        {
            get
            {
                // Critical Section
                lock (padlock)
                {
                    if (m_instance == null)
                    {
                        m_instance = new MessageHeader();
                    } // End if()
                    return m_instance;
                }
            }
        }

        public eSymelorLodgingDeviceTypes DeviceType { get { return _deviceType; } set { _deviceType = value;}}
        public uint MessageSequence { get; set; }
        public ushort MessageClass { get; set; }
        public byte ProtocolVersion { get; set; }
        public byte Priority { get; set; }
        public DateTime MessageTime { get; set; }
        /// <summary>
        /// The setter stores the caller's array itself, so later edits to that array change the
        /// header.
        /// </summary>
        public byte[] MACAddress { get; set; }
    }
}
