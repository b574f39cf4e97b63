namespace ZalsaLio.Core.Types.Extensions.String.ToLong
{

	public static class StringToLong
	{
		/// <summary>
		///  string input extension method for converting a string to a long
		/// </summary>
		/// <param name="input">the string that should be converted</param>
		/// <param name="_default">as fallback value if the string is empty or can't be converted</param>
		/// <returns>the converted long value or the fallback value if something went wrong</returns>
		public static long ToLong(this string input, long _default = 0)
		{
			if (string.IsNullOrEmpty(input))
				return _default;

			// Parses in the current culture. Decimal text, group separators and out-of-range
			// numbers return _default.
			if (!long.TryParse(input, out var output))
				return _default;

			return output;
		}
	}
}
