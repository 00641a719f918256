/*
 * Describes one application found on a card, whose payload spans an ordered list of sectors, and
 * maps card-wide offsets to payload positions through those sectors.
 */
namespace Symelor.Lodging.Mifare.Common
{
    using System;
    using System.Collections.Generic;

    [Serializable()]
    public class ApplicationInCard
    {
        public String ApplicationID { get; set; }

        public Byte[] Payload { get; set; }

        public List<ApplicationField> Fields { get; set; }

        /// <summary>
        /// Read from the first listed sector, so the sector list must not be empty.
        /// </summary>
        public Int32 PayloadStartOffset { get { return this.SectorsInfo[0].SectorStartOffset; } }

        public List<ApplicationSectorInfo> SectorsInfo { get; set; }

        /// <summary>
        /// Sectors are scanned in list order, and each earlier sector adds its payload byte count;
        /// e.g. a sector spanning 0–63 with 48 payload bytes, then offset 70 in a sector starting
        /// at 64, yields 48 + 6 = 54.
        /// </summary>
        public Int32 GetOffsetInPayload(Int32 offsetBasedOnFullCard)
        {
            Int32 offsetInPayload = 0;

            foreach (ApplicationSectorInfo sectorInfo in this.SectorsInfo)
            {
                if (offsetBasedOnFullCard >= sectorInfo.SectorStartOffset && offsetBasedOnFullCard <= sectorInfo.SectorEndOffset)
                {
                    offsetInPayload += offsetBasedOnFullCard - sectorInfo.SectorStartOffset;
                    
                    // In this case the offset is in the end of sector and the trailer is set to be not taken into account for the offset calculation.
                    if (offsetBasedOnFullCard == sectorInfo.SectorEndOffset)
                    {
                        offsetInPayload -= sectorInfo.SectorTrailerBytesCount;
                    }
                    
                    return offsetInPayload;
                }
                else
                {
                    offsetInPayload += sectorInfo.SectorPayloadBytesCount;
                }
            }

            // Reached when no listed sector's start–end range contains the offset.
            throw new ApplicationException("Offset is outside application payload!");
        }
    }
}
