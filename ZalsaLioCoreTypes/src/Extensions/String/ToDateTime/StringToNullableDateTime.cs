/*
 * Parses strings into nullable DateTime values, returning null rather than throwing on blank or
 * unparseable input.
 */
using System;
using System.Globalization;

namespace ZalsaLio.Core.Types.Extensions.String.ToDateTime
{
	using DateTime = System.DateTime;

	public static class StringToNullableDateTime
	{
		public static DateTime? ToNullableDateTime(this string input)
		{
			if (string.IsNullOrWhiteSpace(input))
				return null;

			if (DateTime.TryParse(input, out var dateTime))
				return dateTime;

			// If normal parsing fails, a whole number is read as a raw tick count, but only when
			// it is above the Unix epoch's ticks; smaller numbers give null.
			if (long.TryParse(input, out var ticks))
			{
				if (ticks > new DateTime(1970, 1, 1).Ticks)
					return new DateTime(ticks);
			}

			return null;
		}

		public static DateTime? ToNullableDateTime(this string input, string format)
		{
			if (string.IsNullOrWhiteSpace(input))
				return null;

			// The input must match the format exactly and is read with invariant culture.
			if (DateTime.TryParseExact(input, format, CultureInfo.InvariantCulture, DateTimeStyles.None, out var dateTime))
				return dateTime;

			return null;
		}
	}
}
