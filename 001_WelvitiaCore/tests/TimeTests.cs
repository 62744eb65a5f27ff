/*
 * Pins down, through xUnit assertions, several behaviours. Time converts spans between units and
 * into text, measures spans across midnight and over daily schedules, and stamps a time zone onto
 * a date. Periodicity finds the next date of a recurrence. Calendars maps day codes, works out who
 * owns a calendar and describes shifts and periods. Expected texts are built from the R resource
 * strings, so they hold in whatever language the resources carry, while dates and numbers rely on
 * the culture fixed in the constructor.
 */
using System;
using System.Data;
using System.Globalization;
using Welvitia.Core.Models;
using Xunit;
using R = Welvitia.Core.Properties.Resources;

namespace Welvitia.Core.Tests
{
    public class TimeTests
    {
        public TimeTests()
        {
            // xUnit builds a new instance for every test, so this runs before each one; the
            // expected strings assume MM/dd/yyyy dates and '.' decimals.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
        }

        [Fact]
        public void TimeConvertsBetweenUnitsAndText()
        {
            // 90 minutes is 1.5 hours.
            Assert.Equal(1.5, Time.ToDouble(TimeSpan.FromMinutes(90), TimeUnit.Hours));
            // The sign applies to both parts: -1.5 hours is -1 h and -30 min, not -1 h +30 min.
            Assert.Equal(new TimeSpan(-1, -30, 0), Time.ToTimeSpan(TimeUnit.Hours, -1.5));
            // Days fold into hours; singular and plural names come from the resources.
            Assert.Equal($"26 {R.Hours.ToLower()} 5 {R.Minutes.ToLower()}", Time.ToString(new TimeSpan(1, 2, 5, 0)));
            // A value of exactly 1 takes the singular resource name.
            Assert.Equal($"1 {R.Hour.ToLower()}", Time.ToString(TimeUnit.Hours, 1));
            // Minutes are hidden from 2 hours on; seconds stay without a limit.
            Assert.Equal($"2 {R.Hours_Abbreviation.ToLower()} 15 {R.Seconds_Abbreviation.ToLower()}", Time.ToString(new TimeSpan(2, 30, 15), 2, null, true));
            // 5:40 gives 5 minutes, not 6, so dropped seconds are cut off rather than rounded.
            Assert.Equal($"5 {R.Minutes.ToLower()}", Time.ToString(new TimeSpan(0, 5, 40), includeSeconds: false));
            // A zero span has no text and yields null, not an empty string.
            Assert.Null(Time.ToString(TimeSpan.Zero));
        }

        [Fact]
        public void TimeCalculatesSpansAcrossMidnightAndSchedules()
        {
            // An end before the start wraps past midnight: 22:00 to 06:00 is 2 + 6 = 8 hours. The
            // cast picks the nullable overload.
            Assert.Equal(TimeSpan.FromHours(8), Time.CalculateTime((DateTime?)new DateTime(1, 1, 1, 22, 0, 0), new DateTime(1, 1, 1, 6, 0, 0)));
            Assert.Equal(TimeSpan.FromHours(3), Time.CalculateTime((DateTime?)new DateTime(1, 1, 1, 9, 0, 0), new DateTime(1, 1, 1, 12, 0, 0)));
            // Day 1 09:00 to day 3 17:00: an 8-hour window on each of 3 days.
            Assert.Equal(TimeSpan.FromHours(24), Time.CalculateTimeSchedule(new DateTime(2024, 3, 1, 9, 0, 0), new DateTime(2024, 3, 3, 17, 0, 0)));
            // Unlike CalculateTime, a schedule whose end precedes its start gives zero instead of
            // wrapping.
            Assert.Equal(TimeSpan.Zero, Time.CalculateTimeSchedule(new DateTime(2024, 3, 3, 9, 0, 0), new DateTime(2024, 3, 1, 17, 0, 0)));

            // A fixed +2 offset with no daylight rules keeps the result independent of the
            // machine's own zone.
            var zone = TimeZoneInfo.CreateCustomTimeZone("Test+2", TimeSpan.FromHours(2), "Test+2", "Test+2");
            var applied = Time.ApplyTimeZone(new DateTime(2024, 7, 1, 12, 0, 0, DateTimeKind.Utc), zone);
            Assert.Equal(TimeSpan.FromHours(2), applied.Offset);
            // The clock reading stays 12:00 while the offset becomes +2, so the time is stamped
            // with the zone, not converted to 14:00.
            Assert.Equal(new DateTime(2024, 7, 1, 12, 0, 0), applied.DateTime);
            // A null zone gives DateTimeOffset.MinValue instead of throwing.
            Assert.Equal(DateTimeOffset.MinValue, Time.ApplyTimeZone(DateTime.Now, null));
        }

        [Fact]
        public void PeriodicityNextDateFollowsTypeAndActiveDays()
        {
            var weekdays = new Periodicity { Type = PeriodicityType.Daily, RepeatEvery = 2, DayMonday = true, DayTuesday = true, DayWednesday = true, DayThursday = true, DayFriday = true };
            // From Friday 15/03/2024, two active days later skips the weekend: Tuesday.
            Assert.Equal(new DateTime(2024, 3, 19), weekdays.NextDate(new DateTime(2024, 3, 15)));
            // One active day a week: the second Monday after Friday 15/03/2024.
            Assert.Equal(new DateTime(2024, 3, 25), new Periodicity { Type = PeriodicityType.Daily, RepeatEvery = 2, DayMonday = true }.NextDate(new DateTime(2024, 3, 15)));

            var fortnightly = new Periodicity { Type = PeriodicityType.Weekly, RepeatEvery = 2, DayWednesday = true };
            // Every 2 weeks on Wednesday: from Wednesday 13/03/2024 the next date is two weeks
            // later, 27/03/2024.
            Assert.Equal(new DateTime(2024, 3, 27), fortnightly.NextDate(new DateTime(2024, 3, 13)));

            // 31 January plus one month lands on the last day of February, which is the 29th in
            // the leap year 2024.
            Assert.Equal(new DateTime(2024, 2, 29), new Periodicity { Type = PeriodicityType.Monthly, RepeatEvery = 1 }.NextDate(new DateTime(2024, 1, 31)));
            // 29/02/2024 plus one year falls back to 28/02/2025.
            Assert.Equal(new DateTime(2025, 2, 28), new Periodicity { Type = PeriodicityType.Annual, RepeatEvery = 1 }.NextDate(new DateTime(2024, 2, 29)));
        }

        [Fact]
        public void CalendarsMapDayKindsAndCalendarOwners()
        {
            Assert.Equal(CalendarDayKind.Holidays, Calendars.ToCalendarDayKind("v"));
            Assert.Equal("B", Calendars.ToCalendarDayKind(CalendarDayKind.WorkLeave));
            // The object cast selects the overload that reads a code; null is not mapped and
            // throws.
            Assert.Throws<NotImplementedException>(() => Calendars.ToCalendarDayKind((object)null));

            var table = new DataTable();
            table.Columns.Add("CodTipoCalendario");
            table.Columns.Add("CodEmpleado");
            table.Columns.Add("CodMaquina");
            // With the type empty, an employee wins over a machine when both are set.
            Assert.Equal(CalendarKind.Employee, Calendars.ToCalendarKind(table.Rows.Add(null, "E1", "M1")));
            // A calendar type outranks an employee.
            Assert.Equal(CalendarKind.TypeCalendar, Calendars.ToCalendarKind(table.Rows.Add("T1", "E1", null)));
            // No owner at all means the company calendar.
            Assert.Equal(CalendarKind.Company, Calendars.ToCalendarKind(table.Rows.Add(null, null, null)));
            // The field name 'codmaquina' differs in case from the table's column, and the Data
            // overload still finds it.
            var data = new Models.Data { Fields = new System.Collections.Generic.List<DataField> { new DataField("CodTipoCalendario", null, false), new DataField("CodEmpleado", null, false), new DataField("codmaquina", "M1", false) } };
            Assert.Equal(CalendarKind.Machine, Calendars.ToCalendarKind(data));
        }

        [Fact]
        public void CalendarsDescribeShiftsAndPeriods()
        {
            var t = new Func<int, DateTime>(hour => new DateTime(1, 1, 1, hour, 0, 0));
            // A second shift whose start equals its end, 16:00 to 16:00, is left out.
            Assert.Equal(string.Format(R.Calendar_Between, "08:00", "14:00"), Calendars.ToString(t(8), t(14), t(16), t(16)));
            // A second shift ending at DateTime.MinValue is shown as running to 24:00.
            Assert.Equal(string.Format(R.Calendar_And, string.Format(R.Calendar_Between, "08:00", "14:00"), string.Format(R.Calendar_Between, "22:00", "24:00")),
                Calendars.ToString(t(8), t(14), t(22), DateTime.MinValue));
            // Two empty shifts give an empty string, not null.
            Assert.Equal(string.Empty, Calendars.ToString(t(8), t(8), t(9), t(9)));
            // With hours null they are worked out from the shifts: 6 + 4.
            Assert.Equal($"  (03/04/2024 - 03/08/2024  08:00 - 14:00  16:00 - 20:00)  (10 {R.Hours.ToLower()})",
                Calendars.ToString(new DateTime(2024, 3, 4), new DateTime(2024, 3, 8), t(8), t(14), t(16), t(20), null));
            // Equal start and end dates print one date, and a shift with only a start prints just
            // 08:00. The invariant culture writes 4 March 2024 as 03/04/2024.
            Assert.Equal("  (03/04/2024  08:00)", Calendars.ToString(new DateTime(2024, 3, 4), new DateTime(2024, 3, 4), t(8), null));
        }
    }
}
