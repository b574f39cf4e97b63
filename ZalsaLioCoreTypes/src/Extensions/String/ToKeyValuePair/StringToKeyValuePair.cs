/*
 * Parses text of key=value entries into a dictionary, splitting entries on the platform newline or
 * on a caller-given regex pattern. Entries without '=' are skipped, and the first occurrence of a
 * repeated key wins.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace ZalsaLio.Core.Types.Extensions.String.ToKeyValuePair
{
	public static class StringToKeyValuePair
	{
		public static Dictionary<string, string> ToKeyValuePair(this string input)
		{
			if (input == null)
				return new Dictionary<string, string>();

			var result = new Dictionary<string, string>();
			// Splitting on Environment.NewLine leaves text with other line endings as one entry.
			var splitted = Regex.Split(input, Environment.NewLine);

			foreach (var line in splitted)
			{
				if (line.Contains("="))
				{
					// Only the parts before and after the first '=' up to any second '=' are used,
					// so "a=b=c" stores key "a" with value "b".
					string[] keyValuePair = line.Split('=');

					if (!result.ContainsKey(keyValuePair[0]))
						result.Add(keyValuePair[0], keyValuePair[1]);
				}
			}

			return result;
		}

		public static Dictionary<string, string> ToKeyValuePair(this string input, string keyseperator)
		{
			if (input == null)
				return new Dictionary<string, string>();

			var result = new Dictionary<string, string>();
			// keyseperator is a regex pattern, so characters such as '|' or '.' must be escaped to
			// split literally.
			var splitted = Regex.Split(input, keyseperator);

			foreach (var line in splitted)
			{
				if (line.Contains("="))
				{
					string[] keyValuePair = line.Split('=');

					if (!result.ContainsKey(keyValuePair[0]))
						result.Add(keyValuePair[0], keyValuePair[1]);
				}
			}

			return result;
		}
	}
}
