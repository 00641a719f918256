/*
 * Request operation codes: members count 0 to 7 in order, then RequestCardInfo is fixed at 10.
 */
namespace Symelor.Lodging.Device.ClientService
{
    public enum eEncoderRequestOperations
    {
        None,

        RequestEncodeKey,
        RequestReadMifareStandard,
        RequestReadMifareExpress,

        RequestSendConfiguration,
        RequestMACAddress,

        RequestIdentify,

        RequestEraseKey,

        RequestCardInfo = 10
    }
}
