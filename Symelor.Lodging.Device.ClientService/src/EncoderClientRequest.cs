/*
 * Carries one request to an encoder: device and transaction identity, the requested operation, and
 * for key operations the card size, UID and payload bytes.
 */
using Symelor.Lodging.Mifare.Common;

namespace Symelor.Lodging.Device.ClientService
{
    public class EncoderClientRequest
    {
        public string MACAddress { get; set; }

        public uint DeviceID { get; set; }

        public string TransactionID { get; set; }

        public eEncoderRequestOperations EncoderOperation { get; set; }

        //---- key request ------
        public MifareCardSize CardSize { get; set; }

        public byte[] CardUID { get; set; }

        public byte[] Payload { get; set; }
    }
}
