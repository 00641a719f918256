/*
 * Bundles an application's payload with the key A, access bits and key B to be written alongside
 * it.
 */
namespace Symelor.Lodging.Mifare.Common
{
    using System;

    [Serializable()]
    public class ApplicationToWrite
    {
        public String ApplicationID { get; set; }

        public Byte[] Payload { get; set; }

        public Byte[] KeyA { get; set; }

        public Byte[] AccessBits { get; set; }

        public Byte[] KeyB { get; set; }
    }
}
