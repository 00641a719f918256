/*
 * Records one sector's place on the card and how its bytes split between payload and trailer, as
 * used for offset mapping.
 */
namespace Symelor.Lodging.Mifare.Common
{
    using System;

    [Serializable()]
    public class ApplicationSectorInfo
    {
        public Int32 SectorNumber { get; set; }

        public Int32 SectorPayloadBytesCount { get; set; }

        public Int32 SectorTrailerBytesCount { get; set; }

        public Int32 SectorStartOffset { get; set; }

        public Int32 SectorEndOffset { get; set; }
    }
}
