namespace Symelor.Lodging.Mifare.Common
{
    using System;

    /// <summary>
    /// The SectorTrailer class.
    /// </summary>
    [Serializable()]
    public class SectorTrailer
    {
        /// <summary>
        /// The KeyA byte array.
        /// </summary>
        public Byte[] KeyA;

        /// <summary>
        /// AccessBits (Keys A and B).
        /// </summary>
        public Byte[] AccessBits;

        /// <summary>
        /// KeyB byte array.
        /// </summary>
        public Byte[] KeyB;
    }
}
