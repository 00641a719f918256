/*
 * Pairs a field kind with its raw bytes, as one serializable entry in an application's field list.
 */
namespace Symelor.Lodging.Mifare.Common
{
    using System;

    public enum ApplicationFieldType
    {
        Unknown,
        OffsetEndEncodedApplicationPayload,
    }

    [Serializable()]
    public class ApplicationField
    {
        public ApplicationFieldType FieldType { get; set; }

        public Byte[] ValueBytes { get; set; }
    }
}
