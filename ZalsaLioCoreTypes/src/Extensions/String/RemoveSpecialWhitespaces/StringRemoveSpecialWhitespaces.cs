/*
 * Strips a fixed set of zero-width and invisible format characters from a string, keeping all
 * other characters in order.
 */
using System.Linq;

namespace ZalsaLio.Core.Types.Extensions.String.RemoveSpecialWhitespaces
{
	public static class StringRemoveSpecialWhitespaces
	{
		public static string RemoveSpecialWhitespaces(this string input)
		{
			char[] whitespaceChars = new char[] { '\u180E', '\u200B', '\u200C', '\u200D', '\u2060', '\uFEFF' };
			return new string(input.ToCharArray().Where(c => !whitespaceChars.Contains(c)).ToArray());
		}
	}
}
