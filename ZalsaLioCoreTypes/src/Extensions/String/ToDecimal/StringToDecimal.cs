/*
 * Parses strings to decimal with a chosen culture, invariant by default, giving null or a fallback
 * when empty or unparseable.
 */
using System;
using System.Globalization;

namespace ZalsaLio.Core.Types.Extensions.String.ToDecimal
{
	public static class StringToDecimal
	{
		public static decimal ToDecimal(this string input, decimal fallbackValue = 0, CultureInfo cultureInfo = null)
		{
			return input.ToNullableDecimal(cultureInfo) ?? fallbackValue;
		}

		public static decimal? ToNullableDecimal(this string input, CultureInfo cultureInfo = null)
		{
			if (string.IsNullOrEmpty(input))
				return null;

			cultureInfo = cultureInfo ?? CultureInfo.InvariantCulture;
			// Spaces are removed first, so "1 234.5" parses as 1234.5 under invariant culture;
			// NumberStyles.Any also accepts currency symbols and exponents.
			input = input.Replace(" ", string.Empty);

			if (decimal.TryParse(input, NumberStyles.Any, cultureInfo, out decimal result))
				return result;

			return null;
		}
	}
}
