using System;
using Symelor.Lodging.Mifare.Common;
using Xunit;

namespace Symelor.Tests
{
    public class PosHelperTests
    {
        [Theory]
        [InlineData("1020")]
        [InlineData("109")]
        public void Format1RoundTripsRoomAndDates(string room)
        {
            var bytes = PosHelper.GetBytesFormat1(room, new DateTime(2026, 5, 1, 14, 0, 0), new DateTime(2026, 5, 3, 11, 30, 0), 7);
            Assert.Equal(PosReadBackResult.Format1, PosHelper.BytesToSource(bytes, out var result));
            Assert.Equal(new[] { room, "2026-05-01 14:00:00", "2026-05-03 11:30:00" }, result);
        }

        [Fact]
        public void UndefinedDigitsRoundTrip()
        {
            var bytes = PosHelper.GetBytesUndefined("0123456789");
            Assert.Equal(PosReadBackResult.Undefined, PosHelper.BytesToSource(bytes, out var result));
            Assert.Equal("0123456789", result[0]);
        }

        [Fact]
        public void RejectsMissingOrBadInput()
        {
            Assert.Null(PosHelper.GetBytesUndefined("12a"));
            Assert.Null(PosHelper.GetBytesFormat1("101", null, DateTime.Now, 1));
            Assert.Equal(PosReadBackResult.None, PosHelper.BytesToSource(new byte[0], out _));
            Assert.Equal(PosReadBackResult.Failure, PosHelper.BytesToSource(new byte[] { 0x41, 0x42 }, out var result));
            Assert.Null(result);
        }
    }
}
