/*
 * Plain data types that XmlSerializer maps to SOAP message parts. They are a base response with
 * success flag, code and message, two responses that add an access key or a PMS transaction
 * number, a fault body, WS-Security timestamp and username token types, and an AuthHeader that
 * carries WS-Addressing fields plus the security block. Only AuthHeader has code beyond fields, in
 * its constructor.
 */
using System.Web.Services;
using System.Web.Services.Protocols;
using System.Xml.Serialization;
using System;

namespace Symelor.Wireless.BLayer.WirelessTools
{
    public class CMessengerBaseResponse
    {
        // Fields
        [XmlElement(Namespace="http://tempuri.org")]
        public bool bSuccess;
        [XmlElement(Namespace="http://tempuri.org")]
        public int ResponseCode;
        [XmlElement(Namespace="http://tempuri.org")]
        public string ResponseMessage;
    }

    public class CMessengerResponse : CMessengerBaseResponse
    {
        // Fields
        [XmlElement(Namespace="http://tempuri.org")]
        public string retAccessKey;
    }

    public class CMessengerGuestCreateResponse : CMessengerBaseResponse
    {
        // Fields
        [XmlElement(Namespace = "http://tempuri.org")]
        public long retPMSTransactionNo;
    }

    public class Fault
    {
        // Fields
        [XmlElement(Namespace="http://tempuri.org")]
        public string faultcode;
        [XmlElement(Namespace="http://tempuri.org")]
        public string faultstring;
        [XmlElement(Namespace="http://tempuri.org")]
        public string detailInfo;
    }

    public class CTimestamp
    {
        // Fields
        [XmlElement(Namespace="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")]
        public Guid Id;
        /// <summary>
        /// Created and Expires have no XmlElement attribute, because an attribute applies only to
        /// the member right after it, so they serialize without the namespace given to Id.
        /// </summary>
        public DateTime Created;
        public DateTime Expires;
    }

    public class CUserNameToken
    {
        // Fields
        [XmlElement(Namespace="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")]
        public Guid Id;
        /// <summary>
        /// As in CTimestamp, only Id carries the namespace; Username, Password, Nonce and Created
        /// use the default.
        /// </summary>
        public string Username;
        public string Password;
        public string Nonce;
        public DateTime Created;
    }

    public class SecurityHeader
    {
        // Fields
        [XmlElement(Namespace="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")]
        public CTimestamp Timestamp;
        [XmlElement(Namespace="http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")]
        public CUserNameToken UsernameToken;
    }


    public class AuthHeader : SoapHeader
    {
        // Ctor
        public AuthHeader()
        {
            // With MustUnderstand false, a SOAP receiver that does not process this header may
            // ignore it rather than return a fault.
            base.MustUnderstand = false;
        }

        // Fields
        [XmlElement(Namespace="http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string Action;
        [XmlElement(Namespace="http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string From;
        [XmlElement(Namespace="http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public Guid MessageID;
        [XmlElement(Namespace="http://schemas.xmlsoap.org/ws/2004/08/addressing/role/anonymous")]
        public string ReplyTo;
        [XmlElement(Namespace="http://schemas.xmlsoap.org/ws/2004/08/addressing")]
        public string To;
        /// <summary>
        /// Security has no XmlElement attribute, so it is written without the addressing namespace
        /// used by the other header fields.
        /// </summary>
        public SecurityHeader Security;
    }
}
