/*
 * Models one scheduled item read from a database row and expands its recurrence into concrete
 * dates. FromDbReader maps a row by column name. GenerateDates narrows the requested window using
 * To and MaxLogDate, asks the generator for the item's IntervalType for candidates starting at
 * From, and then keeps only dates inside the window and inside the item's yearly period, returned
 * in order. Each generator spaces repeats by Step, and results are produced lazily, so exceptions
 * from the generators surface only when the dates are enumerated.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums;
using Enums = ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GenerateCheckpointLogs
{
    public class ObjectItemModel
    {
        public int Id { get; set; }
        public IntervalType? IntervalType { get; set; }
        public int? Interval { get; set; }
        /// <summary>
        /// A null, zero or negative Interval becomes 1, so every generator loop moves forward.
        /// </summary>
        int Step => Math.Max(1, Interval ?? 1);
        public WeekdayFlag Weekdays { get; set; }
        public int? DayOfMonth { get; set; }
        public DateTime? From { get; set; }
        public DateTime? To { get; set; }
        public int? PeriodStartDay { get; set; }
        public Month? PeriodStartMonth { get; set; }
        public int? PeriodEndDay { get; set; }
        public Month? PeriodEndMonth { get; set; }
        public NthWeekOfMonth? NthWeekOfMonth { get; set; }
        public int? DueInDays { get; set; }
        public int? EarliestCompletionInDays { get; set; }
        public DateTime? MaxLogDate { get; set; }

        /// <summary>
        /// Columns are read by name, so the query feeding this reader must return every one of
        /// these column names.
        /// </summary>
        public static ObjectItemModel FromDbReader(DbDataReader reader) =>
            new()
            {
                Id = reader.GetInt32("Id"),
                IntervalType = reader.GetNullableEnum<IntervalType>("IntervalType"),
                Interval = reader.GetNullableInt32("Interval"),
                Weekdays = reader.GetEnum<WeekdayFlag>("Weekdays"),
                DayOfMonth = reader.GetNullableInt32("DayOfMonth"),
                From = reader.GetNullableDateTime("From"),
                To = reader.GetNullableDateTime("To"),
                PeriodStartDay = reader.GetNullableInt32("PeriodStartDay"),
                PeriodStartMonth = reader.GetNullableEnum<Month>("PeriodStartMonth"),
                PeriodEndDay = reader.GetNullableInt32("PeriodEndDay"),
                PeriodEndMonth = reader.GetNullableEnum<Month>("PeriodEndMonth"),
                NthWeekOfMonth = reader.GetNullableEnum<NthWeekOfMonth>("NthWeekOfMonth"),
                DueInDays = reader.GetNullableInt32("DueInDays"),
                EarliestCompletionInDays = reader.GetNullableInt32("EarliestCompletionInDays"),
                MaxLogDate = reader.GetNullableDateTime("MaxLogDate")
            };

        /// <summary>
        /// Candidates always start at From, so the recurrence stays anchored to it, and start only
        /// filters the results. For example, with a daily item every 3 days from Jan 1 and start
        /// Jan 5, the candidates are Jan 1, 4, 7, … and the first result is Jan 7. A null From
        /// gives no dates at all.
        /// </summary>
        public IEnumerable<DateTime> GenerateDates(DateTime start, DateTime end)
        {
            if (From == null)
            {
                return Enumerable.Empty<DateTime>();
            }

            if (To != null && To < end)
            {
                end = To.Value;
            }

            // MaxLogDate moves start only when it is not earlier than start. With start Mar 1, a
            // MaxLogDate of Mar 10 gives Mar 11, while a MaxLogDate of Feb 20 leaves start
            // unchanged.
            if (MaxLogDate != null && MaxLogDate >= start)
            {
                start = MaxLogDate.Value.AddDays(1);
            }

            // The sort is needed because Weekly yields one weekday's whole series before the next,
            // not in calendar order.
            return GenerateDatesForIntervalType(From.Value, end)
                .Where(d => d >= start)
                .Where(IsValidPeriod)
                .OrderBy(dateToDoTask => dateToDoTask);
        }

        IEnumerable<DateTime> GenerateDatesForIntervalType(DateTime start, DateTime end)
        {
            // None, a null IntervalType or any unlisted value falls through to an empty result.
            switch (IntervalType)
            {
                case Enums.IntervalType.None:
                    break;
                case Enums.IntervalType.Daily:
                    return Daily(start, end);
                case Enums.IntervalType.Weekly:
                    return Weekly(start, end);
                case Enums.IntervalType.SpecificDayInMonth:
                    return MonthlySpecificDay(start, end);
                case Enums.IntervalType.NthWeekdayOfMonth:
                    return MonthlyNthWeek(start, end);
                case Enums.IntervalType.Yearly:
                    return Yearly(start, end);
            }

            return Enumerable.Empty<DateTime>();
        }

        IEnumerable<DateTime> Daily(DateTime start, DateTime end)
        {
            var currentDate = start;
            while (currentDate <= end)
            {
                yield return currentDate;
                currentDate = currentDate.AddDays(Step);
            }
        }

        /// <summary>
        /// The day is recomputed from DayOfMonth every month rather than carried over from the
        /// previous date, so clamping does not drift. DayOfMonth 31 gives Jan 31, then Feb 28 or
        /// 29, then Mar 31.
        /// </summary>
        IEnumerable<DateTime> MonthlySpecificDay(DateTime start, DateTime end)
        {
            var currentDate = NextMonthDay(start, DayOfMonth ?? 1);
            while (currentDate <= end)
            {
                yield return currentDate;
                var nextMonth = currentDate.AddMonths(Step);
                var maxDay = DateTime.DaysInMonth(nextMonth.Year, nextMonth.Month);
                currentDate = new DateTime(nextMonth.Year, nextMonth.Month, Math.Min(maxDay, DayOfMonth ?? 1));
            }
        }

        /// <summary>
        /// Each selected weekday runs as its own series, 7·Step days apart, starting at its first
        /// occurrence on or after start. A Weekdays value with no flags set gives no dates.
        /// </summary>
        IEnumerable<DateTime> Weekly(DateTime start, DateTime end)
        {
            var weekDays = ConvertToDayOfWeeks(Weekdays);
            foreach (var weekDay in weekDays)
            {
                var currentDate = NextWeekday(start, weekDay);
                while (currentDate <= end)
                {
                    yield return currentDate;
                    currentDate = currentDate.AddDays(Step * 7);
                }
            }
        }

        /// <summary>
        /// The walk starts at the first day of start's month, so the candidate for that first month
        /// can fall before start and is filtered out. Weekdays must be exactly one flag here, or
        /// WeekdayFlagToDayOfWeek throws.
        /// </summary>
        IEnumerable<DateTime> MonthlyNthWeek(DateTime start, DateTime end)
        {
            var currentDate = new DateTime(start.Year, start.Month, 1);
            var weekday = WeekdayFlagToDayOfWeek(Weekdays);
            var schedule = NthWeekOfMonth ?? Enums.NthWeekOfMonth.FirstWeek;
            while (currentDate <= end)
            {
                var nthWeek = GetNthWeekdayOfMonth(currentDate, weekday, schedule);
                if (nthWeek >= start && nthWeek <= end)
                {
                    yield return nthWeek;
                }

                currentDate = currentDate.AddMonths(Step);
            }
        }

        /// <summary>
        /// Combined or empty flag values reach the default arm and throw.
        /// </summary>
        static DayOfWeek WeekdayFlagToDayOfWeek(WeekdayFlag weekdays) => weekdays switch
        {
            WeekdayFlag.Monday => DayOfWeek.Monday,
            WeekdayFlag.Tuesday => DayOfWeek.Tuesday,
            WeekdayFlag.Wednesday => DayOfWeek.Wednesday,
            WeekdayFlag.Thursday => DayOfWeek.Thursday,
            WeekdayFlag.Friday => DayOfWeek.Friday,
            WeekdayFlag.Saturday => DayOfWeek.Saturday,
            WeekdayFlag.Sunday => DayOfWeek.Sunday,
            _ => throw new ArgumentOutOfRangeException(nameof(Weekdays))
        };

        /// <summary>
        /// A series anchored on Feb 29 lands on the last day of February every year, so 2024-02-29
        /// gives 2025-02-28 and 2028-02-29. Each year is computed from From rather than from the
        /// previous result. The loop ends only through yield break once a date passes end.
        /// </summary>
        IEnumerable<DateTime> Yearly(DateTime start, DateTime end)
        {
            var startDate = From!.Value.Date;
            var lastDayOfFebruary = startDate is { Month: 2, Day: 29 };

            for (var years = 0; ; years += Step)
            {
                var nextYear = startDate.AddYears(years);
                if (lastDayOfFebruary)
                {
                    nextYear = new DateTime(nextYear.Year, 2, DateTime.DaysInMonth(nextYear.Year, 2));
                }

                if (nextYear > end)
                {
                    yield break;
                }

                if (nextYear >= start.Date)
                {
                    yield return nextYear;
                }
            }
        }

        /// <summary>
        /// The period is built in the date's own year. When the start falls after the end, the
        /// period wraps over New Year: with Nov 1 to Feb 28, Dec 15 and Jan 10 pass and Jun 1
        /// fails. Missing bounds default to Jan 1 and Dec 31, so an item with no period accepts
        /// every date.
        /// </summary>
        bool IsValidPeriod(DateTime date)
        {
            var year = date.Year;
            var periodStart = PeriodStart(year);
            var periodEnd = PeriodEnd(year);

            bool IsPeriodOverlappingNewYears() => periodStart > periodEnd;
            bool IsValidPeriodWithOverlappingYear() => date >= periodStart || date <= periodEnd;
            bool IsValidPeriodWithinSameYear() => date >= periodStart && date <= periodEnd;

            return IsPeriodOverlappingNewYears() ? IsValidPeriodWithOverlappingYear() : IsValidPeriodWithinSameYear();
        }

        /// <summary>
        /// The day is clamped to the month's length in that year, so a start of Feb 29 becomes Feb
        /// 28 in 2023.
        /// </summary>
        DateTime PeriodStart(int year)
        {
            if (PeriodStartDay != null && PeriodStartMonth != null)
            {
                var day = DayNotExceedingMonthMaximum(year, (int) PeriodStartMonth.Value, PeriodStartDay.Value);
                return new DateTime(year, (int) PeriodStartMonth.Value, day);
            }

            return new DateTime(year, 1, 1);
        }

        DateTime PeriodEnd(int year)
        {
            if (PeriodEndDay != null && PeriodEndMonth != null)
            {
                var day = DayNotExceedingMonthMaximum(year, (int) PeriodEndMonth.Value, PeriodEndDay.Value);
                return new DateTime(year, (int) PeriodEndMonth.Value, day);
            }

            return new DateTime(year, 12, 31);
        }

        /// <summary>
        /// If the clamped day in date's month is already past, the next month is used: from Jan 20
        /// with day 15, the result is Feb 15.
        /// </summary>
        static DateTime NextMonthDay(DateTime date, int dayOfMonth)
        {
            var maxDay = DateTime.DaysInMonth(date.Year, date.Month);
            var day = new DateTime(date.Year, date.Month, Math.Min(dayOfMonth, maxDay));
            return day >= date ? day : day.AddMonths(1);
        }

        /// <summary>
        /// Days are yielded in a fixed Monday-to-Sunday order, whatever order the flags were set
        /// in.
        /// </summary>
        static IEnumerable<DayOfWeek> ConvertToDayOfWeeks(WeekdayFlag weekdayFlag)
        {
            if (weekdayFlag.HasFlag(WeekdayFlag.Monday))
                yield return DayOfWeek.Monday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Tuesday))
                yield return DayOfWeek.Tuesday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Wednesday))
                yield return DayOfWeek.Wednesday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Thursday))
                yield return DayOfWeek.Thursday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Friday))
                yield return DayOfWeek.Friday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Saturday))
                yield return DayOfWeek.Saturday;

            if (weekdayFlag.HasFlag(WeekdayFlag.Sunday))
                yield return DayOfWeek.Sunday;
        }

        /// <summary>
        /// DayOfWeek counts from Sunday as 0, so going from a Friday (5) to Monday (1) adds 7 + 1 −
        /// 5 = 3 days.
        /// </summary>
        static DateTime NextWeekday(DateTime date, DayOfWeek dayOfWeek)
        {
            if (date.DayOfWeek == dayOfWeek)
            {
                return date;
            }

            return date.DayOfWeek > dayOfWeek
                ? date.AddDays(7 + dayOfWeek - date.DayOfWeek)
                : date.AddDays(dayOfWeek - date.DayOfWeek);
        }

        /// <summary>
        /// The enum's numeric value is treated as n. In a month whose 1st is a Wednesday, the first
        /// Monday is the 6th, so n = 3 gives the 20th.
        /// </summary>
        static DateTime GetNthWeekdayOfMonth(DateTime month, DayOfWeek weekday, NthWeekOfMonth nthWeekOfMonth)
        {
            var daysUntilFirstWeekday = NextWeekday(new DateTime(month.Year, month.Month, 1), weekday);
            var nthWeekDay = daysUntilFirstWeekday.AddDays(((int) nthWeekOfMonth - 1) * 7);

            // Not every month has the requested week of the weekday, so
            // we may overshoot the month by a week.  In this case, simply remove a week.
            if (nthWeekDay.Month != month.Month)
                nthWeekDay = nthWeekDay.AddDays(-7);

            return nthWeekDay;
        }

        static int DayNotExceedingMonthMaximum(int inputYear, int inputMonth, int inputDay)
        {
            var maxDay = DateTime.DaysInMonth(inputYear, inputMonth);
            return Math.Min(inputDay, maxDay);
        }
    }
}
