
/*
 * Request and response shapes for VIP key encoder operations: CVIPRequestInfo names the operation
 * and carries its inputs, and CVIPResponse reports a fault reason, message, transaction number and
 * key GUID.
 */
namespace Symelor.Wireless.BLayer.WirelessTools
{
    public class CVIPRequestInfo
    {
        public enum eVIPEncoderOperations
        {
            None = 0,
            SymelorEncodeVIPNumber = 1,
            /// <summary>
            /// Members after SymelorEncodeVIPNumber are numbered implicitly: readback is 2, get UID
            /// 3, encoder ready 4 and reset 5.
            /// </summary>
            SymelorReadbackVIPNoFromKey,
            SymelorGetUID,
            SymelorIsEncoderReady,
            SymelorResetEncoder,
        }

        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public eVIPEncoderOperations VIPOperation;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
		public uint TransactionNo;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string WorkstationID = string.Empty;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string VIPMemberID = string.Empty;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public bool OverwriteIfExists = true;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string KeyUID = string.Empty;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public bool EncoderReady = true;
        [System.Xml.Serialization.XmlElement(Namespace = "http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string ExtraInfo = string.Empty;
    }

    public class CVIPResponse
    {
        /// <summary>
        /// The response fields have no XmlElement attributes, so XmlSerializer writes them in the
        /// default namespace, unlike the request fields.
        /// </summary>
        public eDetailEncoderFaultReasons EncoderFaultReason;
        public string GenericMessage;
        public uint TransactionNo;
        public string KeyGUIDNumber;
    }
}
