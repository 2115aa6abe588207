/*
 * Each test puts a Calendar control, filling a form run by FormHost.Run, and drives it through its
 * ICalendarComIncoming interface. Dates go in and come out as strings in the round-trip form
 * yyyy-MM-ddTHH:mm:ss. FormatStr is the display pattern and decides whether a time of day is kept.
 * The tests also cover parsing and strict checking in a pattern given per call, and showing a date
 * in corporate time.
 */
using System.Linq;
using System.Windows.Forms;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Controls.Tests
{
    public class CalendarTests
    {
        /// <summary>
        /// The control is added to the form before its pattern is set, and the steps run inside
        /// FormHost.Run, so every test works on a hosted control.
        /// </summary>
        private static void WithCalendar(string formatStr, System.Action<ICalendarComIncoming> steps)
        {
            FormHost.Run(form =>
            {
                Calendar calendar = new Calendar { Dock = DockStyle.Fill };
                form.Controls.Add(calendar);
                calendar.FormatStr = formatStr;
                steps(calendar);
            });
        }

        [Fact]
        public void ASetDateComesBackWithItsTime()
        {
            WithCalendar("yyyy-MM-dd HH:mm", calendar =>
            {
                Assert.True(calendar.SetDate("2024-03-05T10:30:00"));
                Assert.Equal("2024-03-05T10:30:00", calendar.GetDate());
                // A string that is not in the round-trip form is refused, and the date set before
                // it stays.
                Assert.False(calendar.SetDate("05.03.2024"));
                Assert.Equal("2024-03-05T10:30:00", calendar.Date);
                // Midnight chooses no time.
                calendar.Date = "2024-03-06";
                Assert.Equal("2024-03-06T00:00:00", calendar.GetDate());
            });
        }

        [Fact]
        public void APatternWithoutHoursKeepsTheDayOnly()
        {
            WithCalendar("yyyy-MM-dd", calendar =>
            {
                Assert.True(calendar.SetDate("2024-03-05T10:30:00"));
                // The pattern has no hours, so 10:30 is dropped and the day comes back at
                // midnight.
                Assert.Equal("2024-03-05T00:00:00", calendar.GetDate());
            });
        }

        [Fact]
        public void DatesAreParsedAndValidatedInTheGivenPattern()
        {
            WithCalendar("", calendar =>
            {
                Assert.Equal("2024-03-05T14:20:00", calendar.ParseDate("05.03.2024 14:20", "dd.MM.yyyy HH:mm"));
                // Text that does not fit the pattern parses to an empty string rather than
                // throwing.
                Assert.Equal("", calendar.ParseDate("no date", "dd.MM.yyyy"));
                Assert.True(calendar.StrictValidate("2024-02-29", "yyyy-MM-dd"));
                // 2024 is a leap year and 2023 is not. The next line shows that trailing text also
                // fails the strict check.
                Assert.False(calendar.StrictValidate("2023-02-29", "yyyy-MM-dd"));
                Assert.False(calendar.StrictValidate("2024-02-29 10:00", "yyyy-MM-dd"));
                string today = System.DateTime.Today.ToString(System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.LongDatePattern);
                // "long_date" stands for the current culture's long date pattern, so today's date
                // written in that pattern must pass.
                Assert.True(calendar.StrictValidate(today, "long_date"));
            });
        }

        [Fact]
        public void CorporateTimeShowsTheSameMoment()
        {
            WithCalendar("yyyy-MM-dd HH:mm", calendar =>
            {
                // The offset is given in minutes.
                calendar.CorporateToLocalOffset = "60";
                Assert.True(calendar.SetDate("2024-03-05T00:30:00"));
                calendar.SelectCorporateTimeZone = "true";
                Assert.Equal("true", calendar.SelectCorporateTimeZone);
                // With corporate time shown, 00:30 on 5 March less the 60-minute offset is 23:30
                // on 4 March, so the month view selects the 4th. GetDate still returns the stored
                // moment.
                Assert.Equal(new System.DateTime(2024, 3, 4), ((Control)calendar).Controls.OfType<MonthCalendar>().Single().SelectionStart);
                Assert.Equal("2024-03-05T00:30:00", calendar.GetDate());
                Assert.True(calendar.SetDate("2024-03-06T00:30:00"));
                calendar.SelectCorporateTimeZone = "false";
                // A date set while corporate time is shown reads back unchanged after switching
                // back.
                Assert.Equal("2024-03-06T00:30:00", calendar.GetDate());
            });
        }
    }
}
