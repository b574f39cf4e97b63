namespace ZalsaLio.Core.Types.Extensions.String.ToInt
{

	public static class StringToInt
	{
		/// <summary>
		/// string input extension method for converting a string to an int
		/// </summary>
		/// <param name="input">the string that should be converted</param>
		/// <param name="_default">as fallback value if the string is empty or can't be converted</param>
		/// <returns>the converted int value or the fallback value if something went wrong</returns>
		public static int ToInt(this string input, int _default = 0)
		{
			if (string.IsNullOrEmpty(input))
				return _default;

			// Parses in the current culture. Decimal text or out-of-range numbers return _default.
			if (!int.TryParse(input, out var output))
				return _default;

			return output;
		}

		public static int? ToNullableInt(this string input)
		{
			if (string.IsNullOrEmpty(input))
				return null;

			// The same rules as ToInt apply, but failures return null instead of a fallback.
			if (!int.TryParse(input, out var output))
				return null;

			return output;
		}
	}
}
