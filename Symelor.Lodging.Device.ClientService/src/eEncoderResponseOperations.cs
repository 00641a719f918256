/*
 * Response operation codes numbered 0 to 4 in order, with ResponseCardInfo fixed at 10.
 */
namespace Symelor.Lodging.Device.ClientService
{
    public enum eEncoderResponseOperations
    {
        None,

        ResponseEncodeKey,
        ResponseReadKey,

        ResponseSendConfiguration,
        ResponseMACAddress,
        ResponseCardInfo = 10
    }
}
