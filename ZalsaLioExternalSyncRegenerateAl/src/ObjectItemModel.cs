/*
 * Describes one object item's recurrence schedule, loaded from a database row, and expands it into
 * the dates on which it occurs. GenerateDates caps the requested end at To, picks a generator by
 * IntervalType, filters the candidates through a yearly start/end window and sorts them. Each
 * generator walks forward from From in steps of Interval, taken as at least 1, and clamps a day
 * that a month lacks to that month's last day. The window may wrap over new year, and unset window
 * fields default to 1 January and 31 December.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs.Enums;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs
{
    public class ObjectItemModel
    {
        /// <summary>
        /// Weekdays is read as a required integer column, while every other field except Id accepts
        /// a database null.
        /// </summary>
        public static ObjectItemModel FromDbReader(DbDataReader reader)
        {
            return new ObjectItemModel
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
                EarliestCompletionInDays = reader.GetNullableInt32("EarliestCompletionInDays")
            };
        }

        public int Id { get; set; }

        public IntervalType? IntervalType { get; set; }
        public int? Interval { get; set; }
        /// <summary>
        /// Treats a missing, zero or negative Interval as 1, so every generator advances at least
        /// one unit per step and its loop ends.
        /// </summary>
        private int Step => Math.Max(1, this.Interval ?? 1);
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

        public IEnumerable<DateTime> GenerateDates(DateTime end)
        {
            // Without From there is no anchor date, so nothing is generated; To only narrows end
            // and never widens it.
            if (!this.From.HasValue) return Enumerable.Empty<DateTime>();
            if (this.To.HasValue && this.To.Value < end) end = this.To.Value;

            // Sorting is needed because Weekly emits one run per weekday, for example all Mondays
            // before all Fridays.
            return this.GenerateDatesForIntervalType(this.From.Value, end)
                .Where(IsValidPeriod)
                .OrderBy(dateToDoTask => dateToDoTask);
        }

        private IEnumerable<DateTime> GenerateDatesForIntervalType(DateTime start, DateTime end)
        {
            // A null IntervalType matches no case and, like None, falls through to an empty
            // sequence.
            switch (this.IntervalType)
            {
                case Enums.IntervalType.None: break;
                case Enums.IntervalType.Daily: return this.Daily(start, end);
                case Enums.IntervalType.Weekly: return this.Weekly(start, end);
                case Enums.IntervalType.SpecificDayInMonth: return this.MonthlySpecificDay(start, end);
                case Enums.IntervalType.NthWeekdayOfMonth: return this.MonthlyNthWeek(start, end);
                case Enums.IntervalType.Yearly: return this.Yearly(start, end);
            }
            return Enumerable.Empty<DateTime>();
        }

        private IEnumerable<DateTime> Daily(DateTime start, DateTime end)
        {
            var currentDate = start;

            while (currentDate <= end)
            {
                yield return currentDate;
                // AddDays keeps From's time of day, so every generated date carries the same time.
                currentDate = currentDate.AddDays(this.Step);
            }
        }

        private IEnumerable<DateTime> MonthlySpecificDay(DateTime start, DateTime end)
        {
            // The first occurrence is the chosen day (default 1) in start's month, or in the
            // following month if that day is already past.
            var currentDate = NextMonthDay(start, this.DayOfMonth.GetValueOrDefault(1));
            while (currentDate <= end)
            {
                yield return currentDate;

                // Just go to first of month then back to the expected day of month. This avoids issues like incrementing Feb 30.
                DateTime dt = currentDate.AddMonths(this.Step);
                // Example: with DayOfMonth 31, Jan 31 2024 steps to Feb 29 (AddMonths clamps). Feb
                // 29 then steps to Mar 29, and the Min with 31 restores Mar 31.
                int dim = DateTime.DaysInMonth(dt.Year, dt.Month);
                currentDate = new DateTime(dt.Year, dt.Month, Math.Min(dim, this.DayOfMonth.GetValueOrDefault(1)));
            }
        }

        private IEnumerable<DateTime> Weekly(DateTime start, DateTime end)
        {
            // Each selected weekday gets its own weekly run, starting at its first occurrence on
            // or after start. If no flag is set, nothing is produced.
            var weekdays = ConvertToDayOfWeeks(this.Weekdays);
            foreach (var dayOfWeek in weekdays)
            {
                var currentDate = NextWeekday(start, dayOfWeek);
                while (currentDate <= end)
                {
                    yield return currentDate;
                    currentDate = currentDate.AddDays(this.Step * 7);
                }
            }
        }

        private IEnumerable<DateTime> MonthlyNthWeek(DateTime start, DateTime end)
        {
            // Iterating from the first of start's month means that month is still considered. The
            // target date is then checked against start, so an occurrence earlier in that month is
            // skipped.
            var currentDate = new DateTime(start.Year, start.Month, 1);
            // Only a single weekday flag maps to a DayOfWeek here; no flag or several flags throw.
            var weekday = WeekdayFlagToDayOfWeek(this.Weekdays);
            var schedule = this.NthWeekOfMonth.GetValueOrDefault(Enums.NthWeekOfMonth.FirstWeek);

            while (currentDate <= end)
            {
                var nthWeekdayOfMonth = GetNthWeekdayOfMonth(currentDate, weekday, schedule);
                if (nthWeekdayOfMonth >= start && nthWeekdayOfMonth <= end)
                    yield return nthWeekdayOfMonth;
                currentDate = currentDate.AddMonths(this.Step);
            }
        }

        private static DayOfWeek WeekdayFlagToDayOfWeek(WeekdayFlag weekdays)
        {
            switch (weekdays)
            {
                case WeekdayFlag.Monday: return DayOfWeek.Monday;
                case WeekdayFlag.Tuesday: return DayOfWeek.Tuesday;
                case WeekdayFlag.Wednesday: return DayOfWeek.Wednesday;
                case WeekdayFlag.Thursday: return DayOfWeek.Thursday;
                case WeekdayFlag.Friday: return DayOfWeek.Friday;
                case WeekdayFlag.Saturday: return DayOfWeek.Saturday;
                case WeekdayFlag.Sunday: return DayOfWeek.Sunday;
                default: throw new ArgumentOutOfRangeException(nameof(Weekdays));
            }
        }

        private IEnumerable<DateTime> Yearly(DateTime start, DateTime end)
        {
            // Anchors on From's date part rather than on start, so the yearly cadence stays
            // aligned to From. Years before start are counted but not returned.
            DateTime dateToDoTask = this.From.Value.Date;

            // A 29 February anchor is kept on the last day of February, for example 28 Feb 2025
            // and 29 Feb 2028.
            bool lastDayOfFebruary = dateToDoTask.Month == 2 && dateToDoTask.Day == 29;
            int years = 0;

            while (true)
            {
                DateTime dateInYear = dateToDoTask.AddYears(years);

                if (lastDayOfFebruary)
                {
                    dateInYear = new DateTime(dateInYear.Year, 2, DateTime.DaysInMonth(dateInYear.Year, 2));
                }

                if (dateInYear > end)
                    yield break;

                if (dateInYear >= start.Date)
                    yield return dateInYear;

                years += this.Step;
            }
        }

        private bool IsValidPeriod(DateTime date)
        {
            // Builds the window in the date's own year. When the start lies after the end, as in 1
            // Nov to 28 Feb, the window wraps over new year: 15 Dec passes (on or after 1 Nov), 10
            // Jan passes (on or before 28 Feb) and 10 Mar fails.
            int year = date.Year;
            var periodStart = PeriodStart(year);
            var periodEnd = PeriodEnd(year);

            bool IsPeriodOverlappingNewYears() => periodStart > periodEnd;

            bool IsValidPeriodWithOverlappingYear() => date >= periodStart || date <= periodEnd;

            bool IsValidPeriodWithinSameYear() => date >= periodStart && date <= periodEnd;

            return IsPeriodOverlappingNewYears() ? IsValidPeriodWithOverlappingYear() : IsValidPeriodWithinSameYear();
        }

        /// <summary>
        /// A custom start needs both day and month; otherwise the window opens on 1 January. A day
        /// past the month's end is clamped, so 29 Feb in 2025 becomes 28 Feb.
        /// </summary>
        private DateTime PeriodStart(int year)
        {
            var inputMonth = this.PeriodStartMonth;
            var inputDay = this.PeriodStartDay;

            if (inputDay.HasValue && inputMonth.HasValue)
            {
                var day = DayNotExceedingMonthMaximum(year, (int)inputMonth, inputDay.Value);
                return new DateTime(year, (int)inputMonth, day);
            }

            return new DateTime(year, 1, 1);
        }

        /// <summary>
        /// Mirrors PeriodStart, defaulting to 31 December when either part is missing.
        /// </summary>
        private DateTime PeriodEnd(int year)
        {
            var inputMonth = this.PeriodEndMonth;
            var inputDay = this.PeriodEndDay;

            if (inputDay.HasValue && inputMonth.HasValue)
            {
                var day = DayNotExceedingMonthMaximum(year, (int)inputMonth, inputDay.Value);
                return new DateTime(year, (int)inputMonth, day);
            }

            return new DateTime(year, 12, 31);
        }

        /// <summary>
        /// Example: day 15 with date 20 Mar gives 15 Mar, which is earlier, so 15 Apr is returned.
        /// Day 31 with date 10 Apr is clamped to 30 Apr, which is returned as is.
        /// </summary>
        private static DateTime NextMonthDay(DateTime date, int dayOfMonth)
        {
            int daysInMonth = DateTime.DaysInMonth(date.Year, date.Month);
            var current = new DateTime(date.Year, date.Month, Math.Min(dayOfMonth, daysInMonth));

            return current >= date ? current : current.AddMonths(1);
        }

        /// <summary>
        /// Checks each flag separately, so any combination of days maps to the matching DayOfWeek
        /// values in Monday-to-Sunday order.
        /// </summary>
        private static IEnumerable<DayOfWeek> ConvertToDayOfWeeks(WeekdayFlag weekdayFlag)
        {
            if (weekdayFlag.HasFlag(WeekdayFlag.Monday)) yield return DayOfWeek.Monday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Tuesday)) yield return DayOfWeek.Tuesday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Wednesday)) yield return DayOfWeek.Wednesday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Thursday)) yield return DayOfWeek.Thursday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Friday)) yield return DayOfWeek.Friday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Saturday)) yield return DayOfWeek.Saturday;
            if (weekdayFlag.HasFlag(WeekdayFlag.Sunday)) yield return DayOfWeek.Sunday;
        }

        /// <summary>
        /// Example: from a Wednesday (3), Monday (1) is behind, so it adds 1 - 3 + 7 = 5 days;
        /// Friday (5) is ahead, so it adds 2. On the same weekday the date comes back unchanged.
        /// </summary>
        private static DateTime NextWeekday(DateTime date, DayOfWeek dayOfWeek)
        {
            if (date.DayOfWeek == dayOfWeek)
                return date;
            if (date.DayOfWeek > dayOfWeek)
                return date.AddDays((int)dayOfWeek - (int)date.DayOfWeek + 7);
            return date.AddDays((int)dayOfWeek - (int)date.DayOfWeek);
        }

        /// <summary>
        /// Finds the first matching weekday of the month, then adds (n - 1) weeks, taking the
        /// enum's integer value as n. If that spills into the next month it steps back one week, so
        /// an n beyond the month's count gives the last occurrence. Example: n = 2 with Monday in
        /// June 2024 gives 3 June + 7 = 10 June.
        /// </summary>
        private static DateTime GetNthWeekdayOfMonth(DateTime month, DayOfWeek weekday, NthWeekOfMonth nthWeekOfMonth)
        {
            var nextWeekday = NextWeekday(new DateTime(month.Year, month.Month, 1), weekday);
            nextWeekday = nextWeekday.AddDays(((int)nthWeekOfMonth - 1) * 7);
            if (nextWeekday.Month != month.Month)
            {
                nextWeekday = nextWeekday.AddDays(-7);
            }

            return nextWeekday;
        }

        private static int DayNotExceedingMonthMaximum(int inputYear, int inputMonth, int inputDay)
        {
            var daysInMonth = DateTime.DaysInMonth(inputYear, inputMonth);
            return Math.Min(inputDay, daysInMonth);
        }
    }
}
