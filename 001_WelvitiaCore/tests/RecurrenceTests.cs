/*
 * Checks how a recurrence task finds its next run in UTC. It covers the daily default, the weekly,
 * monthly and yearly patterns with their day periods, and intervals within a day bounded by start
 * and end hours. It also covers execution and end-date limits, invalid settings and a local time
 * zone. Patterns are also asked directly for a next date from the last run and the moment asked,
 * and the task model is round-tripped through JSON.
 */
using System;
using System.Collections.Generic;
using Welvitia.Core.Exceptions;
using Welvitia.Core.Recurrence;
using Welvitia.Core.Recurrence.Period;
using Xunit;

namespace Welvitia.Core.Tests
{
    public class RecurrenceTests
    {
        /// <summary>
        /// Builds times of UTC kind in one fixed year, the same kind the task is asked with and
        /// answers in.
        /// </summary>
        private static DateTime Utc(int month, int day, int hour, int minute = 0)
        {
            return new DateTime(2024, month, day, hour, minute, 0, DateTimeKind.Utc);
        }

        [Fact]
        public void DailyTaskRunsTodayAtItsHourOrTomorrow()
        {
            // With no pattern set the task runs daily: asked before 09:00 it runs that day, and
            // asked after it runs the next day.
            var task = new RecurrenceTask { StartTime = new TimeSpan(9, 0, 0) };
            Assert.Equal(Utc(3, 15, 9), task.GetNextExecutionUTC(Utc(3, 15, 8)));
            Assert.Equal(Utc(3, 16, 9), task.GetNextExecutionUTC(Utc(3, 15, 10)));
            Assert.Equal("D", task.PatternToChar());
        }

        [Fact]
        public void WeeklyTaskGoesToTheNextChosenWeekday()
        {
            var task = new RecurrenceTask
            {
                StartTime = new TimeSpan(8, 0, 0),
                RecurrencePattern = new RecurrenceWeekly { Every = 1, FirstDayOfWeek = DayOfWeek.Monday, DaysOfWeek = new List<DayOfWeek> { DayOfWeek.Monday, DayOfWeek.Thursday } }
            };
            // Tuesday 12/03/2024 -> Thursday 14/03; after Thursday's run -> Monday 18/03.
            Assert.Equal(Utc(3, 14, 8), task.GetNextExecutionUTC(Utc(3, 12, 10)));
            task.LastExecutionUTC = Utc(3, 14, 8);
            Assert.Equal(Utc(3, 18, 8), task.GetNextExecutionUTC(Utc(3, 14, 9)));

            // The model survives its JSON form, pattern type included.
            var copy = RecurrenceTask.DeserializeFromJson(task.SerializeToJson());
            Assert.IsType<RecurrenceWeekly>(copy.RecurrencePattern);
            Assert.Equal(Utc(3, 18, 8), copy.GetNextExecutionUTC(Utc(3, 14, 9)));
            // Blank JSON gives null instead of throwing.
            Assert.Null(RecurrenceTask.DeserializeFromJson(" "));

            // Every 2 weeks from the week of Monday 11/03/2024: the next run is in the week of 25/03,
            // whether asked early in the week after or late in it; a chosen Monday is a valid day.
            var fortnightly = new RecurrenceWeekly { Every = 2, FirstDayOfWeek = DayOfWeek.Monday, DaysOfWeek = new List<DayOfWeek> { DayOfWeek.Monday, DayOfWeek.Thursday } };
            Assert.Equal(new DateTime(2024, 3, 25), fortnightly.GetNextDate(new DateTime(2024, 3, 14), new DateTime(2024, 3, 18)));
            Assert.Equal(new DateTime(2024, 3, 25), fortnightly.GetNextDate(new DateTime(2024, 3, 11), new DateTime(2024, 3, 22)));
            Assert.True(fortnightly.ValidateDate(new DateTime(2024, 3, 18)));
            // Every 2 days, 10 days after the last run: 2 days from now, not 2 days after the last run.
            Assert.Equal(new DateTime(2024, 3, 13), new RecurrenceDaily { Every = 2 }.GetNextDate(new DateTime(2024, 3, 1), new DateTime(2024, 3, 11)));
        }

        [Fact]
        public void MonthlyAndYearlyPeriodsClampToShortMonths()
        {
            var task = new RecurrenceTask
            {
                StartTime = new TimeSpan(6, 0, 0),
                RecurrencePattern = new RecurrenceMonthly { Every = 1, Period = new MonthlyDayPeriod { Day = 31 } }
            };
            // Day 31 is clamped to the last day of a short month, here the 29th of the leap
            // February, because the January run at 06:00 has already passed.
            Assert.Equal(Utc(2, 29, 6), task.GetNextExecutionUTC(Utc(1, 31, 7)));

            var lastFriday = new RecurrenceMonthly { Every = 1, Period = new MonthlyOrdinalPeriod { Ordinal = Ordinals.Last, DayOfWeek = DayOfWeek.Friday } };
            // Last means the final Friday in the month, here the 29th.
            Assert.True(lastFriday.ValidateDate(new DateTime(2024, 3, 29)));
            var firstOfEveryOtherMonth = new RecurrenceMonthly { Every = 2, Period = new MonthlyDayPeriod { Day = 1 } };
            // For this pattern the 1st is a valid day and the 2nd is not.
            Assert.True(firstOfEveryOtherMonth.ValidateDate(new DateTime(2024, 3, 1)));
            Assert.False(firstOfEveryOtherMonth.ValidateDate(new DateTime(2024, 3, 2)));
            // Asked on the last Friday itself, the next one is a month on, on the 26th.
            Assert.Equal(new DateTime(2024, 4, 26), lastFriday.GetNextDate(new DateTime(2024, 3, 29), new DateTime(2024, 3, 29)));
            var secondTuesday = new RecurrenceMonthly { Every = 1, Period = new MonthlyOrdinalPeriod { Ordinal = Ordinals.Second, DayOfWeek = DayOfWeek.Tuesday } };
            // Asked the day after the second Tuesday, the next one is the second Tuesday of the
            // following month.
            Assert.Equal(new DateTime(2024, 4, 9), secondTuesday.GetNextDate(new DateTime(2024, 3, 13), new DateTime(2024, 3, 13)));

            var leapDay = new RecurrenceYearly { Every = 1, Period = new YearlyDayPeriod { Month = 2, Day = 29 } };
            // In a year without a 29th of February, the yearly day clamps to the 28th.
            Assert.Equal(new DateTime(2025, 2, 28), leapDay.GetNextDate(new DateTime(2024, 3, 1), new DateTime(2024, 3, 1)));
        }

        [Fact]
        public void MonthlyPeriodsCountMonthsAcrossAYearEnd()
        {
            var asked = new DateTime(2025, 1, 5);
            // Months are counted across the year end: November plus 3 and December plus 2 both
            // land on the 10th of February.
            Assert.Equal(new DateTime(2025, 2, 10), new MonthlyDayPeriod { Day = 10 }.GetNextDate(new DateTime(2024, 11, 10), asked, 3));
            Assert.Equal(new DateTime(2025, 2, 10), new MonthlyDayPeriod { Day = 10 }.GetNextDate(new DateTime(2024, 12, 10), asked, 2));
            var secondTuesday = new MonthlyOrdinalPeriod { Ordinal = Ordinals.Second, DayOfWeek = DayOfWeek.Tuesday };
            // The ordinal period lands on the second Tuesday of the target month, the 11th.
            Assert.Equal(new DateTime(2025, 2, 11), secondTuesday.GetNextDate(new DateTime(2024, 11, 12), asked, 3));
            var task = new RecurrenceTask
            {
                StartTime = new TimeSpan(9, 0, 0),
                LastExecutionUTC = new DateTime(2024, 11, 10, 9, 0, 0, DateTimeKind.Utc),
                RecurrencePattern = new RecurrenceMonthly { Every = 3, Period = new MonthlyDayPeriod { Day = 10 } }
            };
            // The task adds its 09:00 start to the monthly date counted from its last run.
            Assert.Equal(new DateTime(2025, 2, 10, 9, 0, 0, DateTimeKind.Utc), task.GetNextExecutionUTC(new DateTime(2025, 1, 5, 10, 0, 0, DateTimeKind.Utc)));
        }

        [Fact]
        public void IntervalsAlignToTheStartHourAndStopAtTheEndHour()
        {
            var task = new RecurrenceTask { IntervalTime = TimeSpan.FromMinutes(30) };
            // With no start hour, the interval runs from the moment asked: 10:10 plus 30 minutes.
            Assert.Equal(Utc(3, 15, 10, 40), task.GetNextExecutionUTC(Utc(3, 15, 10, 10)));

            task = new RecurrenceTask { IntervalTime = TimeSpan.FromHours(1), StartTime = new TimeSpan(8, 0, 0), EndTime = new TimeSpan(18, 0, 0) };
            // With a start hour, runs fall on the hour counted from 08:00, so 10:10 gives 11:00.
            // The end hour 18:00 is itself a run, and after it the next is 08:00 the following
            // day.
            Assert.Equal(Utc(3, 15, 11), task.GetNextExecutionUTC(Utc(3, 15, 10, 10)));
            Assert.Equal(Utc(3, 15, 18), task.GetNextExecutionUTC(Utc(3, 15, 17, 30)));
            Assert.Equal(Utc(3, 16, 8), task.GetNextExecutionUTC(Utc(3, 15, 18, 10)));

            // Undefined (-1 minute) means no interval.
            task = new RecurrenceTask { IntervalTime = TimeSpan.FromMinutes((int)Intervals.Undefined), StartTime = new TimeSpan(9, 0, 0) };
            // The task then acts as daily: 10:00 is past 09:00, so it runs the next day.
            Assert.Equal(Utc(3, 16, 9), task.GetNextExecutionUTC(Utc(3, 15, 10)));
        }

        [Fact]
        public void LimitsAndInvalidSettings()
        {
            // Once the execution count reaches its limit there is no next run.
            Assert.Null(new RecurrenceTask { ExecutionsNumber = 3, UntilExecutionsNumber = 3 }.GetNextExecutionUTC(Utc(3, 15, 10)));
            // The next 09:00 run would fall on the following day, past the end date, so there is
            // none.
            Assert.Null(new RecurrenceTask { StartTime = new TimeSpan(9, 0, 0), EndDate = new DateTime(2024, 3, 15, 23, 0, 0) }.GetNextExecutionUTC(Utc(3, 15, 10)));
            // An interval over a day, a zero interval or a pattern repeating every 0 units is
            // rejected when the next run is asked.
            Assert.Throws<HandledException>(() => new RecurrenceTask { IntervalTime = TimeSpan.FromHours(25) }.GetNextExecutionUTC(Utc(3, 15, 10)));
            Assert.Throws<HandledException>(() => new RecurrenceTask { IntervalTime = TimeSpan.Zero }.GetNextExecutionUTC(Utc(3, 15, 10)));
            Assert.Throws<HandledException>(() => new RecurrenceTask { RecurrencePattern = new RecurrenceDaily { Every = 0 } }.GetNextExecutionUTC(Utc(3, 15, 10)));
            // A weekly pattern without days, a monthly one without a period, day 31 of April, and
            // an ordinal period with only its ordinal set all fail validation.
            Assert.Throws<HandledException>(() => new RecurrenceWeekly { Every = 1 }.ValidateModel());
            Assert.Throws<HandledException>(() => new RecurrenceMonthly { Every = 1 }.ValidateModel());
            Assert.Throws<HandledException>(() => new YearlyDayPeriod { Month = 4, Day = 31 }.ValidateModel());
            Assert.Throws<HandledException>(() => new MonthlyOrdinalPeriod { Ordinal = Ordinals.First }.ValidateModel());
        }

        [Fact]
        public void TaskInALocalTimeZoneRunsAtLocalHour()
        {
            // Linux zone id (IANA); a Windows zone name is not known to Mono.
            var task = new RecurrenceTask { StartTime = new TimeSpan(9, 0, 0), TimeZone = TimeZoneInfo.FindSystemTimeZoneById("Europe/Madrid") };
            // Summer (UTC+2): 09:00 local is 07:00 UTC; winter (UTC+1): 08:00 UTC.
            Assert.Equal(Utc(7, 2, 7), task.GetNextExecutionUTC(Utc(7, 1, 10)));
            Assert.Equal(Utc(1, 16, 8), task.GetNextExecutionUTC(Utc(1, 15, 10)));
        }
    }
}
