using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

using Symelor.Lodging.Mifare.Common;

namespace Symelor.Framework.DeviceMessage.Lib
{
    /// <summary>
    /// Only members marked DataMember are serialized by the DataContractSerializer; the header
    /// bytes, operation, DHCP/DNS flags, card inputs and key image are not carried when this object
    /// is serialized.
    /// </summary>
    [DataContract()]
    public class SymelorHubMessageData
    {
        public enum eHubOperations
        {
            None,
            RequestEncodeKey,
            RequestReadKey,
            SendConfiguration,
            RequestMACAddress,
            RequestIdentify,
            /// <summary>
            /// Values are implicit from None = 0 up to RequestIdentify = 5, then RequestCardInfo
            /// jumps to 10; changing the order renumbers everything before it.
            /// </summary>
            RequestCardInfo = 10
        }

        //
        //--Header
        //
        public byte ProtocolVersion { get; set; }
        public byte Priority { get; set; }
        public uint MessageSequence { get; set; }
        [DataMember()]
        public DateTime MessageTime { get; set; }
        [DataMember()]
        public string MACAddress { get; set; }
        [DataMember()]
        public uint TransactionID { get; set; }

        //
        //--Hub Input
        //
        public eHubOperations HubOperation { get; set; }

        //
        //--Coding Options
        //
        public bool UseDHCP { get; set; }
        public bool UseDNS { get; set; }
        public uint DeviceID { get; set; }
        public byte CardPresenceWaitVal { get; set; }
        public byte CardRemovalWaitVal { get; set; }
        public byte[] KeyImage { get; set; }
        public MifareCardSize CardSize { get; set; }
        public byte[] CardUID { get; set; }
        public Boolean UseKeyAuto { get; set; }

        /// <summary>
        /// The name of the Symelor Lodging Key Administrator PC.  This
        /// string can be an empty IPv4 dotted notation or DNS name, or a 
        /// IPv4 dotted notation, or DNS name, server name.
        /// </summary>
        [DataMember()]
        public string ServerName { get; set; }
        /// <summary>
        /// Symelor Lodging Key Administrator PC's static IP address.  ServerName
        /// will override this value.  This value must be in IPv4
        /// dotted notation.
        /// </summary>
        [DataMember()]
        public string ServerStaticIP { get; set; }
        /// <summary>
        /// The Default Gateway IPv4 dotted notation address.  This value must 
        /// be used with the subnet mask.
        /// </summary>
        [DataMember()]
        public string DefaultGatewayIP { get; set; }
        /// <summary>
        /// The subnet mask, IPv4 dotted notation.  This value must 
        /// to be used with the Default Gateway.
        /// </summary>
        [DataMember()]
        public string SubnetMask { get; set; }
        /// <summary>
        /// If DHCP is selected, and a valid static IP address is provided, then
        /// it shall be used and DHCP will not be used.  It must be in IPv4
        /// dotted notation.
        /// </summary>
        [DataMember()]
        public string DeviceStaticIP { get; set; }
        /// <summary>
        /// If DNS is selected, and a valid static IP address is provided, then
        /// it shall be used and DNS will not be used.  It must be in IPv4
        /// dotted notation.
        /// </summary>
        [DataMember()]
        public string LocalDNSIP { get; set; }
        /// <summary>
        /// Configured port to use for destination connection specified, the 
        /// destination server being a Symelor Lodging Key Administrator PC, typically 28000.
        /// </summary>
        [DataMember()]
        public uint ServerPort { get; set; }
        [DataMember()]
        public uint MessageAckTimeout { get; set; }
        [DataMember()]
        public uint MessageRetry { get; set; }
        [DataMember()]
        public uint DetectTimeout { get; set; }
        [DataMember()]
        public uint HubMode { get; set; }
        [DataMember()]
        public uint HubIFType { get; set; }
        [DataMember()]
        public uint Options { get; set; }
        [DataMember()]
        public byte[] SecurityOptions { get; set; }

        public SymelorHubMessageData()
        {
            this.HubOperation = eHubOperations.None;

            //
            //--Header
            //
            this.ProtocolVersion = 0;
            this.Priority = 0;
            // Local time, not UTC, so values compared across machines depend on each machine's
            // time zone.
            this.MessageTime = System.DateTime.Now;
            this.MACAddress = string.Empty;

            //
            //--General Coding Options/Return values
            //
            this.TransactionID = 0;
            this.UseDHCP = true;
            this.UseDNS = false;
            this.ServerName = string.Empty;
            this.ServerStaticIP = string.Empty;
            this.DefaultGatewayIP = string.Empty;
            this.SubnetMask = string.Empty;
            this.DeviceStaticIP = string.Empty;
            this.LocalDNSIP = string.Empty;
            // The server port defaults to 28000 unless configured otherwise.
            this.ServerPort = 28000;
            this.MessageAckTimeout = 30;
            this.MessageRetry = 30;
            this.DetectTimeout = 30;
            this.HubMode = 1;
            this.HubIFType = 0;
            this.Options = 0;
            // SecurityOptions starts as four zero bytes rather than null, so readers can index it
            // without a null check.
            this.SecurityOptions = new byte[] {0,0,0,0};


            //
            //--Coding Options/Inputs
            //
            this.CardPresenceWaitVal = 10;
            this.CardRemovalWaitVal = 30;
            // KeyImage and CardUID stay null until filled, so consumers must check for null before
            // reading their length.
            this.KeyImage = null;
            this.CardUID = null;
            // 99 is cast into MifareCardSize without checking that such a member exists, so code
            // switching on CardSize must handle a value outside the named members.
            this.CardSize = (MifareCardSize)99;
            this.UseKeyAuto = true;
        }
    }
}
