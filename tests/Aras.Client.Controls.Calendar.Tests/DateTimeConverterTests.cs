/*
 * Checks DateTimeConverter's conversion between a zone's local time strings and UTC, its offsets
 * between zones, and which zone names and date strings it accepts.
 */
using System;
using Aras.I18NUtils;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class DateTimeConverterTests
    {
        [Fact]
        public void ALocalTimeOfOneZoneReadsAsTheSameMomentInAnother()
        {
            // Windows names, as clients send them; summer time in New York (UTC-4).
            DateTime utc = DateTimeConverter.ParseFromLocal("Eastern Standard Time", "2024-07-01T08:30:00");
            // 08:30 in New York in July is UTC-4, which is 12:30 UTC. The next line turns that
            // into Tokyo time, UTC+9, which is 21:30.
            Assert.Equal(new DateTime(2024, 7, 1, 12, 30, 0), utc);
            Assert.Equal("2024-07-01T21:30:00", DateTimeConverter.ToLocalString("Tokyo Standard Time", utc));
            Assert.Equal(utc, DateTimeConverter.ParseFromLocal("Tokyo Standard Time", "2024-07-01T21:30:00"));
            Assert.Equal("2024-07-01T08:30:00", DateTimeConverter.ToLocalString("Eastern Standard Time", utc));
        }

        [Fact]
        public void WithoutAZoneTheStringIsUtc()
        {
            // With no zone, whether null here or empty on the next line, the string is taken and
            // given as UTC, unchanged.
            Assert.Equal(new DateTime(2024, 1, 15, 10, 0, 0), DateTimeConverter.ParseFromLocal(null, "2024-01-15T10:00:00"));
            Assert.Equal("2024-01-15T10:00:00", DateTimeConverter.ToLocalString("", new DateTime(2024, 1, 15, 10, 0, 0)));
        }

        [Fact]
        public void OffsetBetweenZonesFollowsDaylightSaving()
        {
            // The offset runs from the first zone to the second, in minutes. In July New York is
            // UTC-4, 13 hours behind Tokyo's UTC+9. In January it is UTC-5, so the gap is 14
            // hours.
            Assert.Equal(13 * 60, DateTimeConverter.OffsetBetweenTimeZones("Eastern Standard Time", "Tokyo Standard Time", new DateTime(2024, 7, 1, 12, 0, 0, DateTimeKind.Utc)));
            Assert.Equal(14 * 60, DateTimeConverter.OffsetBetweenTimeZones("Eastern Standard Time", "Tokyo Standard Time", new DateTime(2024, 1, 15, 12, 0, 0, DateTimeKind.Utc)));
        }

        [Fact]
        public void UnknownZonesAndOtherDateFormsAreRejected()
        {
            Assert.True(DateTimeConverter.HasTimeZone("Eastern Standard Time"));
            // IANA names are accepted as well as Windows names.
            Assert.True(DateTimeConverter.HasTimeZone("Asia/Tokyo"));
            Assert.False(DateTimeConverter.HasTimeZone("UNDEFINED_TIMEZONE_NAME"));
            // Only the round-trip form is read. A month/day string throws FormatException.
            Assert.Throws<FormatException>(() => DateTimeConverter.ParseFromLocal("Eastern Standard Time", "07/01/2024 08:30"));
        }
    }
}
