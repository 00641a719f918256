namespace Symelor.Lodging.Mifare.Common
{
    /// <summary>
    /// The enum for read result.
    /// </summary>
    public enum PosReadBackResult
    {
        /// <summary>
        /// Failed to read
        /// </summary>
        Failure = -1,

        /// <summary>
        /// No data
        /// </summary>
        None = 0,

        /// <summary>
        /// Undefined
        /// </summary>
        Undefined = 1,

        /// <summary>
        /// Format 1
        /// </summary>
        Format1 = 2
    }
}
