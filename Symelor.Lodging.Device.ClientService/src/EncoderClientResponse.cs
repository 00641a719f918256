/*
 * Carries an encoder's reply: device and transaction identity, response operation and success
 * flag.
 */
namespace Symelor.Lodging.Device.ClientService
{
    public class EncoderClientResponse
    {
        public string MACAddress { get; set; }

        public uint DeviceID { get; set; }

        public string TransactionID { get; set; }

        public eEncoderResponseOperations Operation { get; set; }

        public bool Success { get; set; }

        /// <summary>
        /// Defaults give a successful reply with no operation, device 0 and transaction "0", so
        /// callers set only what differs.
        /// </summary>
        public EncoderClientResponse()
        {
            DeviceID = 0;
            TransactionID = "0";
            Operation = eEncoderResponseOperations.None;
            Success = true;
        }
    }
}
