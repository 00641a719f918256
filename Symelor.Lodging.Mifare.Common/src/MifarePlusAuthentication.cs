namespace Symelor.Lodging.Mifare.Common
{
    /// <summary>
    /// Represent the authentication method to be used with mifare plus.
    /// </summary>
    public enum MifarePlusAuthentication
    {
        /// <summary>
        /// When using this method, Level 2 authentication will be tried first, and if it fails, the method will fallback to Level 1.
        /// </summary>
        Optional = 0,

        /// <summary>
        /// Level 1 access only.
        /// </summary>
        Level1 = 1,

        /// <summary>
        /// Level 2 access only.
        /// </summary>
        Level2 = 2
    }
}
