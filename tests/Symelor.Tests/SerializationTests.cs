using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;
using Symelor.Serialization.Attributes;
using Symelor.Serialization.Helper;
using Xunit;

namespace Symelor.Tests
{
    public class SerializationTests
    {
        public class Row
        {
            [CsvColumn("Room No")]
            public string Room { get; set; }

            [CsvColumn("Arrival", "yyyy-MM-dd")]
            public DateTime Arrival { get; set; }
        }

        [Fact]
        public void CsvExportWritesTheNamedColumnsAndFormats()
        {
            var file = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".csv");
            try
            {
                HelperCsv.ToCsvFile(new List<Row> { new Row { Room = "1\"01", Arrival = new DateTime(2026, 3, 4) } }, file);
                var lines = File.ReadAllLines(file);
                Assert.Equal("Room No,Arrival", lines[0]);
                Assert.Equal("\"1\"\"01\",\"2026-03-04\"", lines[1]);
                Assert.Throws<ArgumentException>(() => HelperCsv.ToCsvFile(new List<Row>(), file));
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void JsonRoundTrips()
        {
            var json = HelperJson.ToJson(new Row { Room = "204", Arrival = new DateTime(2026, 1, 2) });
            var back = HelperJson.ToObject<Row>(json);
            Assert.Equal("204", back.Room);
            Assert.Equal(new DateTime(2026, 1, 2), back.Arrival);
        }

        [Fact]
        public void UntypedJsonReadsOnlyTheProgramsOwnTypes()
        {
            var back = HelperJson.ToObject(HelperJson.ToJson(new Row { Room = "204" }));
            Assert.Equal("204", Assert.IsType<Row>(back).Room);
            Assert.ThrowsAny<JsonException>(() => HelperJson.ToObject("{\"$type\":\"System.Text.StringBuilder, mscorlib\"}"));
        }

        [Fact]
        public void JsonForAnObjectTargetReadsOnlyTheProgramsOwnTypes()
        {
            var back = HelperJson.ToObject<object>(HelperJson.ToJson(new Row { Room = "204" }));
            Assert.Equal("204", Assert.IsType<Row>(back).Room);
            Assert.ThrowsAny<JsonException>(() => HelperJson.ToObject<object>("{\"$type\":\"System.Text.StringBuilder, mscorlib\"}"));
        }

        [Fact]
        public void XmlRoundTrips()
        {
            var xml = HelperXml.ToXmlString<Row>(new Row { Room = "305" });
            var back = xml.LoadFromXML<Row>();
            Assert.Equal("305", back.Room);
            Assert.Equal(string.Empty, HelperXml.ToXmlString<Row>(null));
        }
    }
}
