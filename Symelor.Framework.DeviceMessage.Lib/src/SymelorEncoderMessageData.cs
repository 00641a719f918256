using System;
using System.Text;
using System.Runtime.Serialization;
using System.Xml.Serialization;

using Symelor.Lodging.Mifare.Common;

namespace Symelor.Framework.DeviceMessage.Lib
{
    /// <summary>
    /// Only DataMember properties take part in contract serialization; the operation, header bytes
    /// and card inputs are left out.
    /// </summary>
    [DataContract()]
    public class SymelorEncoderMessageData
    {
        public enum eEncoderOperations
        {
            None,
            RequestEncodeKey,
            RequestReadKey,
            SendConfiguration,
            RequestMACAddress,
            RequestIdentify,
            /// <summary>
            /// None through RequestIdentify are 0 to 5 and RequestCardInfo is 10, the same
            /// numbering as the hub operations.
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
        public string TransactionID { get; set; }

        //
        //--Encoder Input
        //
        public eEncoderOperations EncoderOperation { get; set; }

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
        public bool UseKeyAuto { get; set; }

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
        public uint EncoderMode { get; set; }
        [DataMember()]
        public uint EncoderIFType { get; set; }
        [DataMember()]
        public uint Options { get; set; }
        [DataMember()]
        public byte[] SecurityOptions { get; set; }

        public SymelorEncoderMessageData()
        {
            this.EncoderOperation = eEncoderOperations.None;

            //
            //--Header
            //
            this.ProtocolVersion = 0;
            this.Priority = 0;
            // MessageTime uses local time when the object is built, not when it is sent.
            this.MessageTime = System.DateTime.Now;
            this.MACAddress = string.Empty;

            //
            //--General Coding Options/Return values
            //
            this.TransactionID = "0";
            this.UseDHCP = true;
            this.UseDNS = false;
            this.ServerName = string.Empty;
            this.ServerStaticIP = string.Empty;
            this.DefaultGatewayIP = string.Empty;
            this.SubnetMask = string.Empty;
            this.DeviceStaticIP = string.Empty;
            this.LocalDNSIP = string.Empty;
            this.ServerPort = 28000;
            this.MessageAckTimeout = 30;
            this.MessageRetry = 30;
            this.DetectTimeout = 30;
            this.EncoderMode = 1;
            this.EncoderIFType = 0;
            this.Options = 0;
            // Four zero bytes by default so the array is never null on a freshly built object.
            this.SecurityOptions = new byte[] {0,0,0,0};


            //
            //--Coding Options/Inputs
            //
            this.CardPresenceWaitVal = 10;
            this.CardRemovalWaitVal = 30;
            // Key image and card UID remain null until the caller supplies them.
            this.KeyImage = null;
            this.CardUID = null;
            // 99 is forced into MifareCardSize regardless of whether it names a member.
            this.CardSize = (MifareCardSize)99;
            this.UseKeyAuto = true;
        }
    }
}
