/*
 * Returns the last length characters of a string, passing null through.
 */
using System;

namespace ZalsaLio.Core.Types.Extensions.String.Right
{
	public static class StringRight
	{
		public static string Right(this string source, int length)
		{
			if (source == null)
				return null;

			if (length < 0)
				throw new ArgumentOutOfRangeException("length");
			// A length at or past the string's size returns it whole; "abcdef".Right(2) yields
			// "ef".
			if (length >= source.Length)
				return source;

			return source.Substring(source.Length - length, length);
		}
	}
}
