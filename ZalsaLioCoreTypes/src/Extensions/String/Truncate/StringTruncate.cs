/*
 * Shortens a string to at most max characters, passing null and empty input through unchanged.
 */
namespace ZalsaLio.Core.Types.Extensions.String.Truncate
{
	public static class StringTruncate
	{
		public static string Truncate(this string input, int max)
		{
			if (string.IsNullOrEmpty(input))
				return input;
			if (input.Length < max)
				return input;

			return input.Substring(0, max);
		}
	}
}
