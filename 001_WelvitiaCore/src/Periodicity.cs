/*
 * Holds a recurrence rule, serialized as a data contract with a fixed member order: a kind of
 * repeat, an interval, a start and end date, and one on/off flag per weekday. NextDate moves a
 * date forward by one step of the rule and asks DayActivated which weekdays count for the daily
 * and weekly kinds. Neither method reads DateStart or DateEnd.
 */
using System;
using System.Runtime.Serialization;

namespace Welvitia.Core
{
    [Serializable]
    [DataContract]
    public class Periodicity
    {
        #region Properties

        [DataMember(Order = 1)]
        public PeriodicityType Type { get; set; }

        [DataMember(Order = 2)]
        public DateTime DateStart { get; set; }

        [DataMember(Order = 3)]
        public DateTime DateEnd { get; set; }

        /// <summary>
        /// Step size: counted active days for Daily, weeks for Weekly, months and years for the
        /// other kinds.
        /// </summary>
        [DataMember(Order = 4)]
        public short RepeatEvery { get; set; }

        [DataMember(Order = 5)]
        public bool DayMonday { get; set; }

        [DataMember(Order = 6)]
        public bool DayTuesday { get; set; }

        [DataMember(Order = 7)]
        public bool DayWednesday { get; set; }

        [DataMember(Order = 8)]
        public bool DayThursday { get; set; }

        [DataMember(Order = 9)]
        public bool DayFriday { get; set; }

        [DataMember(Order = 10)]
        public bool DaySaturday { get; set; }

        [DataMember(Order = 11)]
        public bool DaySunday { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Time of day is ignored; the default branch only catches values outside the seven
        /// DayOfWeek members.
        /// </summary>
        public bool DayActivated(DateTime date)
        {
            switch (date.DayOfWeek)
            {
                case DayOfWeek.Monday:
                    return DayMonday;
                case DayOfWeek.Tuesday:
                    return DayTuesday;
                case DayOfWeek.Wednesday:
                    return DayWednesday;
                case DayOfWeek.Thursday:
                    return DayThursday;
                case DayOfWeek.Friday:
                    return DayFriday;
                case DayOfWeek.Saturday:
                    return DaySaturday;
                case DayOfWeek.Sunday:
                    return DaySunday;
                default:
                    return false;
            }
        }

        public DateTime NextDate(DateTime date)
        {
            switch (Type)
            {
                case PeriodicityType.Daily:
                    // Counts only activated weekdays. Example: RepeatEvery 2 with weekdays active,
                    // from Friday, skips Saturday and Sunday and lands on Tuesday. With no day
                    // active the loop ends after about one week per repeat plus a week. A RepeatEvery
                    // of 0 or less still moves one day.
                    int count = 0;
                    for (int i = 1; i <= Math.Max(RepeatEvery + 7, RepeatEvery * 7 + 7); i++)
                    {
                        date = date.AddDays(1);
                        if (DayActivated(date)) count++;
                        if (count >= RepeatEvery) break;
                    }
                    break;

                case PeriodicityType.Weekly:
                    // Walks day by day for at most seven days and stops on the first active
                    // weekday; on reaching a Monday it first jumps RepeatEvery - 1 further weeks.
                    // Example: RepeatEvery 2, only Monday active, from a Friday: Saturday, Sunday,
                    // Monday, then +7 days, and that Monday is active, so the result is ten days
                    // later. With no day active it ends seven days on plus the jump.
                    for (int i = 1; i <= 7; i++)
                    {
                        date = date.AddDays(1);
                        if (date.DayOfWeek == DayOfWeek.Monday) date = date.AddDays(7 * (RepeatEvery - 1));
                        if (DayActivated(date)) break;
                    }
                    break;

                case PeriodicityType.Monthly:
                    // AddMonths clamps to the last day of a shorter month, so January 31 plus one
                    // month gives the end of February; AddYears does the same for February 29.
                    date = date.AddMonths(RepeatEvery);
                    break;

                case PeriodicityType.Annual:
                    date = date.AddYears(RepeatEvery);
                    break;
            }

            // A Type not handled above returns the input date unchanged.
            return date;
        }

        #endregion
    }
}
