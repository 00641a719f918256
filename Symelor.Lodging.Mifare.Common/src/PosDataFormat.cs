namespace Symelor.Lodging.Mifare.Common
{
    /// <summary>
    /// The POS data formats.
    /// </summary>
    public enum PosDataFormat
    {
        /// <summary>
        /// None
        /// </summary>
        None = 0,

        /// <summary>
        /// Undefined data format type
        /// </summary>
        Undefined = 1,
        
        /// <summary>
        /// Format 1 data format type
        /// </summary>
        Format1 = 2
    }
}
