/*
 * An inclusive range of comparable values that can be parsed from "from-to" text, used for the
 * excluded batch-number ranges. Parse splits at the first '-' and converts both sides with
 * Convert.ChangeType. ParseList reads ';'-separated ranges and either rethrows on a malformed one
 * or drops it.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Verifications
{
    public readonly struct Range<T> where T : struct, IComparable<T>
    {
        public static Range<T> Parse(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) throw new FormatException("Invalid range format: " + value);
            var separatorIndex = value.IndexOf('-');
            // Splitting at the first '-' means a negative lower bound cannot be written. "-5-10"
            // has the dash at index 0 and is rejected, while "5--3" splits into "5" and "-3" and
            // then fails the order check.
            if (separatorIndex <= 0) throw new FormatException("Invalid range format: " + value);

            Range<T> range;
            try
            {
                var from = value.Substring(0, separatorIndex);
                var to = value.Substring(separatorIndex + 1, value.Length - separatorIndex - 1);
                // Any conversion failure, such as "a-b" for int, is rethrown below as a
                // FormatException that carries the input text.
                range = new Range<T>((T)Convert.ChangeType(from, typeof(T)), (T)Convert.ChangeType(to, typeof(T)));
            }
            catch (Exception)
            {
                throw new FormatException("Invalid range format: " + value);
            }

            // Equal bounds are allowed, so "7-7" covers exactly 7; reversed bounds such as "9-3"
            // are rejected.
            if (range.From.CompareTo(range.To) > 0) throw new FormatException("Invalid range format: " + value);

            return range;
        }

        public static Range<T>[] ParseList(string value, bool ignoreExceptions = false)
        {
            var list = new List<Range<T>>();

            // Null or empty input gives an empty array. Whitespace-only input reaches the loop,
            // and its entries are skipped after trimming.
            if (string.IsNullOrEmpty(value))
            {
                return list.ToArray();
            }

            foreach (var range in value.Split(';'))
            {
                try
                {
                    var trimmedValue = range.Trim();
                    // Empty pieces, for example from a trailing ';', are skipped and never reach
                    // Parse.
                    if(string.IsNullOrWhiteSpace(trimmedValue)) continue;

                    list.Add(Parse(trimmedValue));
                }
                catch (Exception)
                {
                    // With ignoreExceptions set, the bad entry is left out and parsing continues
                    // with the next piece; otherwise the original exception propagates.
                    if (!ignoreExceptions) throw;
                }
            }

            return list.ToArray();
        }

        public Range(T from, T to)
        {
            From = from;
            To = to;
        }

        public readonly T From;
        public readonly T To;

        public bool Contains(T value)
        {
            // Both ends are inclusive: for 10-20, the values 10 and 20 are contained, and 9 and 21
            // are not.
            return From.CompareTo(value) <= 0 && To.CompareTo(value) >= 0;
        }

        public override string ToString()
        {
            // Writes the range back in the same "from-to" form that Parse reads.
            return $"{From}-{To}";
        }
    }
}
