/*
 * Reads a string as true when it matches one of a fixed set of affirmative words, otherwise false
 * or a caller default.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Core.Types.Extensions.String.ToBoolean
{
	public static class StringToBoolean
	{
		/// <summary>
		/// Compared ordinal ignore-case, so "yes" and "YES" both match; whitespace is not trimmed.
		/// </summary>
		private static readonly ICollection<string> PositiveList = new List<string>() { "Y", "Yes", "T", "True", "1", "OK", "Ja" };

		public static bool ToBoolean(this string input)
		{
			return input != null && PositiveList.Any(x => x.Equals(input, StringComparison.OrdinalIgnoreCase));
		}

		/// <summary>
		/// A non-matching input returns defaultValue, so "No" with default true yields true.
		/// </summary>
		public static bool ToBoolean(this string input, bool defaultValue)
		{
			if (input != null && PositiveList.Any(x => x.Equals(input, StringComparison.OrdinalIgnoreCase)))
			{
				return true;
			}

			return defaultValue;
		}
	}
}
