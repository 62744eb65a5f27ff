/*
 * Static helpers for durations: converting a TimeSpan to and from an amount of hours, minutes or
 * seconds, writing a duration as text with unit words from Resources, and measuring spans between
 * dates, clock times and repeated daily windows. The TimeSpan text overloads build on the per-unit
 * ToString, which takes int and decimal values through double. Each TimeUnit switch throws
 * NotImplementedException for other units.
 */
using Welvitia.Core.Properties;
using System;
using System.Linq;
using System.Text;

namespace Welvitia.Core
{
    public class Time
	{
		#region Convert
		public static decimal ToDecimal(TimeSpan time, TimeUnit inTimeUnit)
		{
			return System.Convert.ToDecimal(ToDouble(time, inTimeUnit));
		}

		/// <summary>
		/// Returns the fractional total, e.g. 90 minutes in Hours gives 1.5.
		/// </summary>
		public static double ToDouble(TimeSpan time, TimeUnit inTimeUnit)
		{
			switch (inTimeUnit)
			{
				case TimeUnit.Hours:
					return time.TotalHours;

				case TimeUnit.Minutes:
					return time.TotalMinutes;

				case TimeUnit.Seconds:
					return time.TotalSeconds;

				default:
					throw new NotImplementedException(string.Format(Resources.Exception_TypeNotImplemented, Formats.CodeInMessage(inTimeUnit)));
			}
		}

		public static TimeSpan ToTimeSpan(TimeUnit unit, decimal value)
		{
			return ToTimeSpan(unit, System.Convert.ToDouble(value));
		}

		/// <summary>
		/// Adds the amount to the default DateTime, midnight of year 1, whose Ticks then equal the
		/// span length. The sign is removed first because adding a negative amount to that minimum
		/// date would throw. Example: -1.5 hours gives 54,000,000,000 ticks, negated to minus 1:30.
		/// </summary>
		public static TimeSpan ToTimeSpan(TimeUnit unit, double value)
		{
			long timeSpanSign = 1;

			if (value < 0)
			{
				timeSpanSign = -1;
				value = Math.Abs(value); 
			}

			switch (unit)
			{
				case TimeUnit.Hours:
					return new TimeSpan((new DateTime().AddHours(value)).Ticks * timeSpanSign);

				case TimeUnit.Minutes:
					return new TimeSpan((new DateTime().AddMinutes(value)).Ticks * timeSpanSign);

				case TimeUnit.Seconds:
					return new TimeSpan((new DateTime().AddSeconds(value)).Ticks * timeSpanSign);

				default:
					throw new NotImplementedException(string.Format(Welvitia.Core.Properties.Resources.Exception_TypeNotImplemented, Formats.CodeInMessage(unit)));
			}
		}
		#endregion

		#region Strings
		public static string ToString(TimeUnit unit, int value, bool useAbbreviations = false)
		{
			return ToString(unit, System.Convert.ToDouble(value), useAbbreviations);
		}

		public static string ToString(TimeUnit unit, decimal value, bool useAbbreviations = false)
		{
			return ToString(unit, System.Convert.ToDouble(value), useAbbreviations);
		}

		/// <summary>
		/// The singular word is used only when value is exactly 1; abbreviations have one form.
		/// </summary>
		public static string ToString(TimeUnit unit, double value, bool useAbbreviations = false)
		{
			switch (unit)
			{
				case TimeUnit.Hours:
					if (useAbbreviations)
						return string.Format("{0} {1}", value, Resources.Hours_Abbreviation.ToLower());
					else
						return value == 1 ? string.Format("{0} {1}", value, Resources.Hour.ToLower()) : string.Format("{0} {1}", value, Resources.Hours.ToLower());

				case TimeUnit.Minutes:
					if (useAbbreviations)
						return string.Format("{0} {1}", value, Resources.Minutes_Abbreviation.ToLower());
					else
						return value == 1 ? string.Format("{0} {1}", value, Resources.Minute.ToLower()) : string.Format("{0} {1}", value, Resources.Minutes.ToLower());

				case TimeUnit.Seconds:
					if (useAbbreviations)
						return string.Format("{0} {1}", value, Resources.Seconds_Abbreviation.ToLower());
					else
						return value == 1 ? string.Format("{0} {1}", value, Resources.Second.ToLower()) : string.Format("{0} {1}", value, Resources.Seconds.ToLower());

				default:
					throw new NotImplementedException(string.Format(Welvitia.Core.Properties.Resources.Exception_TypeNotImplemented, Formats.CodeInMessage(unit)));
			}
		}

		/// <summary>
		/// Seconds are left out by passing a threshold of 0, which no non-negative TotalMinutes is
		/// below.
		/// </summary>
		public static string ToString(TimeSpan time, bool includeSeconds = true, bool useAbbreviations = false)
		{
			if (includeSeconds)
				return ToString(time, null, null, useAbbreviations);
			else
				return ToString(time, null, 0, useAbbreviations);
		}

		/// <summary>
		/// Milliseconds are dropped and days are folded into hours; a negative span gets a leading
		/// minus and is formatted by its absolute value. Returns null when nothing was written,
		/// such as for a zero span.
		/// </summary>
		public static string ToString(TimeSpan time, int? minutesUntilHours, int? secondsUntilMinutes, bool useAbbreviations = false)
		{
			StringBuilder sb = new StringBuilder();

			if (time.Ticks < 0)
			{
				sb.Append("-");
				time = new TimeSpan(Math.Abs(time.Ticks));
			}

			if (time.TotalHours >= 1)
			{
				if (sb.Length > 0) sb.Append(" ");
				// Example: 1 day 2 hours gives 26 here although time.Hours is 2.
				sb.Append(ToString(TimeUnit.Hours, (time.Days * 24) + time.Hours, useAbbreviations));
			}

			// With minutesUntilHours 2, 3 hours 15 minutes prints only the hours part;
			// secondsUntilMinutes limits seconds against total minutes the same way.
			if (time.Minutes > 0)
				if (!minutesUntilHours.HasValue || time.TotalHours < minutesUntilHours)
				{
					if (sb.Length > 0) sb.Append(" ");
					sb.Append(ToString(TimeUnit.Minutes, time.Minutes, useAbbreviations));
				}

			if (time.Seconds > 0)
				if ((!secondsUntilMinutes.HasValue || time.TotalMinutes < secondsUntilMinutes))
				{
					if (sb.Length > 0) sb.Append(" ");
					sb.Append(ToString(TimeUnit.Seconds, time.Seconds, useAbbreviations));
				}

			return sb.Length > 0 ? sb.ToString() : null;
		}
		#endregion

		#region Calculate
		public static TimeSpan CalculateTime(DateTime dateTimeStart, DateTime dateTimeEnd)
		{
			return dateTimeEnd.Subtract(dateTimeStart);
		}

		/// <summary>
		/// When the start is not before the end, the end moves to the next day, so 22:00 to 06:00
		/// on the same date gives 8 hours. Both are anchored to today.
		/// </summary>
		public static TimeSpan CalculateTime(DateTime? timeStart, DateTime? timeEnd)
		{
			if (!timeStart.HasValue || !timeEnd.HasValue) return new TimeSpan();

			if (Convert.ValueToDateTime(timeStart) >= Convert.ValueToDateTime(timeEnd))
			{
				return CalculateTime(DateTime.Now.Date, timeStart, DateTime.Now.Date.AddDays(1), timeEnd);
			}
			else
			{
				return CalculateTime(DateTime.Now.Date, timeStart, DateTime.Now.Date, timeEnd);
			}
		}

		/// <summary>
		/// Takes only the time of day from the time values, at whole-second precision, so their
		/// milliseconds are lost.
		/// </summary>
		public static TimeSpan CalculateTime(DateTime dateStart, DateTime? timeStart, DateTime dateEnd, DateTime? timeEnd)
		{
			if (!timeStart.HasValue || !timeEnd.HasValue)
				return new TimeSpan();

			dateStart = new DateTime(dateStart.Year, dateStart.Month, dateStart.Day, timeStart.Value.Hour, timeStart.Value.Minute, timeStart.Value.Second);
			dateEnd = new DateTime(dateEnd.Year, dateEnd.Month, dateEnd.Day, timeEnd.Value.Hour, timeEnd.Value.Minute, timeEnd.Value.Second);
			return dateEnd.Subtract(dateStart);
		}

		public static TimeSpan CalculateTimeSchedule(DateTime dateTimeStart, DateTime dateTimeEnd)
		{
			return CalculateTimeSchedule(dateTimeStart, dateTimeStart, dateTimeEnd, dateTimeEnd);
		}

		/// <summary>
		/// Treats the times as one daily window repeated on each day from start to end: whole days
		/// are removed from the span and the leftover length is counted days + 1 times. Example:
		/// Monday 09:00 to Wednesday 17:00 spans 2 days 8 hours, so 8 hours counted three times
		/// gives 24 hours.
		/// </summary>
		public static TimeSpan CalculateTimeSchedule(DateTime dateStart, DateTime? timeStart, DateTime dateEnd, DateTime? timeEnd)
		{
			if (!timeStart.HasValue || !timeEnd.HasValue) return new TimeSpan();

			if (dateStart > dateEnd) return new TimeSpan();

			dateStart = Convert.ValueToDateTime(dateStart, timeStart);
			dateEnd = Convert.ValueToDateTime(dateEnd, timeEnd);

			var timeSpan = dateEnd.Subtract(dateStart);

			int days = timeSpan.Days;

			timeSpan = timeSpan.Subtract(new TimeSpan(days, 0, 0, 0));

			return timeSpan.Add(TimeSpan.FromSeconds(timeSpan.TotalSeconds * days));
		}
		#endregion

		/// <summary>
		/// Reads date's clock value as time in timeZone. The offset is found from date as given,
		/// then Kind is set to Unspecified because the DateTimeOffset constructor rejects a Utc or
		/// Local value whose offset does not match its kind.
		/// </summary>
		public static DateTimeOffset ApplyTimeZone(DateTime date, TimeZoneInfo timeZone)
		{
			if (timeZone == null) return DateTimeOffset.MinValue;

			TimeSpan offset;

			offset = timeZone.GetUtcOffset(date);

			date = DateTime.SpecifyKind(date, DateTimeKind.Unspecified);

			DateTimeOffset dateResult = new DateTimeOffset(date, offset)
			{
				
			};

			// Gives the same instant with timeZone's offset at that instant, which near a
			// daylight-saving change can differ from the offset found above.
			dateResult = TimeZoneInfo.ConvertTime(dateResult, timeZone);

			return dateResult;
		}
	}
}
