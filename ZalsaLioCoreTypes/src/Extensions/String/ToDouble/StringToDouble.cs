/*
 * Parses strings to double with a chosen culture, invariant by default, giving null or a fallback
 * value when parsing fails.
 */
using System;
using System.Globalization;

namespace ZalsaLio.Core.Types.Extensions.String.ToDouble
{
	/// <summary>
	/// string input extension methods for converting a string to a double
	/// </summary>
	public static class StringToDouble
	{
		public static double ToDouble(this string input, double fallbackValue, CultureInfo cultureInfo = null)
		{
			// A null from ToNullableDouble, for empty or unparseable text, becomes fallbackValue.
			return input.ToNullableDouble(cultureInfo) ?? fallbackValue;
		}

		public static double? ToNullableDouble(this string input, CultureInfo cultureInfo = null)
		{
			if (string.IsNullOrEmpty(input))
				return null;

			cultureInfo = cultureInfo ?? CultureInfo.InvariantCulture;
			// Only ordinary spaces are stripped, so "1 000.5" reads as 1000.5 under invariant
			// culture.
			input = input.Replace(" ", string.Empty);

			if (double.TryParse(input, NumberStyles.Any, cultureInfo, out double result))
				return result;

			return null;
		}
	}
}
