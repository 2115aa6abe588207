/*
 * Checks the locale-aware parsers in Utils and InternalUtils: numbers with a culture's separators,
 * colours as hex or names, dates in Java-style patterns, and the session's culture and zone. The
 * last test changes the thread culture and restores it in finally, so later code on that thread
 * keeps its culture.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Threading;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class ParsingTests
    {
        /// <summary>
        /// Fixed cultures keep the expectations independent of the machine's own settings.
        /// </summary>
        private static readonly CultureInfo German = CultureInfo.GetCultureInfo("de-DE");
        private static readonly CultureInfo English = CultureInfo.GetCultureInfo("en-US");

        [Fact]
        public void NumbersAreReadWithTheSeparatorsOfTheLocale()
        {
            Utils utils = new Utils();
            Assert.True(utils.IsValueNumber("1.234,5", "de-DE"));
            // In de-DE '.' groups digits and ',' marks decimals, so the English-style string is
            // rejected.
            Assert.False(utils.IsValueNumber("1,234.5", "de-DE"));
            // Exponents pass through the floating-point fallback only.
            Assert.True(utils.IsValueNumber("1e5", "en-US"));
            // An unknown culture name gives false here rather than an exception.
            Assert.False(utils.IsValueNumber("12abc", "no-such-locale"));
            // German 1.234,5 comes back in English form as 1234.5, with no group separator.
            Assert.Equal("1234.5", InternalUtils.ParseNumber("1.234,5", German, English));
            Assert.Equal("n/a", InternalUtils.ParseNumber("n/a", German, English));
            // This constructor call gives decimal.MinValue, which ParseToDecimal returns for text
            // it cannot read.
            Assert.Equal(new decimal(-1, -1, -1, true, 0), InternalUtils.ParseToDecimal("n/a", German));
        }

        [Fact]
        public void ColoursAreReadAsHexOrAsNames()
        {
            Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb(), InternalUtils.StringToColor("#ff8000").ToArgb());
            // The '#' is optional and hex letters may be either case.
            Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb(), InternalUtils.StringToColor("FF8000").ToArgb());
            // Six letters that are not hex are a colour name.
            Assert.Equal(Color.Silver, InternalUtils.StringToColor("Silver"));
            Assert.Equal(Color.Black, InternalUtils.StringToColor(""));
        }

        [Fact]
        public void DatesAreReadInTheJavaPatternTheyCameIn()
        {
            // The Java pattern's 'a' is the AM/PM marker, so 02:30 PM read with hh becomes 14:30.
            Assert.Equal(new DateTime(2024, 3, 15, 14, 30, 0), InternalUtils.String2DateTimeJ("15.03.2024 02:30 PM", "dd.MM.yyyy hh:mm a"));
            Assert.Equal(new DateTime(2024, 3, 15), InternalUtils.ParseToDate("03/15/2024", null, CultureInfo.InvariantCulture));
            // With the last argument true, an ISO 8601 string is accepted although the pattern
            // given is dd/MM/yyyy.
            Assert.Equal(new DateTime(2024, 3, 15, 8, 5, 0), InternalUtils.ParseToDate("2024-03-15T08:05:00", "dd/MM/yyyy", English, true));
            // Unreadable text gives DateTime.MinValue, while String2DateTimeJ below throws
            // ArgumentException for blank input.
            Assert.Equal(DateTime.MinValue, InternalUtils.ParseToDate("not a date", "MM/dd/yyyy", English));
            Assert.Throws<ArgumentException>(() => InternalUtils.String2DateTimeJ(" ", "MM/dd/yyyy"));
        }

        [Fact]
        public void SystemInfoTellsTheSessionsCultureAndZone()
        {
            CultureInfo before = Thread.CurrentThread.CurrentCulture;
            try
            {
                Thread.CurrentThread.CurrentCulture = German;
                ISystemInfoComIncoming info = new Utils().SystemInfo;
                Assert.Equal("de-DE", info.CurrentCulture.Name);
                Assert.Equal(TimeZoneInfo.Local.Id, info.CurrentTimeZoneName);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = before;
            }
        }
    }
}
