/*
 * Builds a URL query string by appending name=value pairs to one StringBuilder. Every character
 * outside a fixed ASCII set is percent-encoded as UTF-8 bytes. Values use the invariant culture
 * and dates use ISO-style formats, and a non-string sequence expands into one pair per item under
 * the same name. A null value is dropped, written as a bare name, or written as name=null,
 * depending on QueryStringNullValueHandling. An instance keeps its text across Add calls, and
 * QueryString returns everything added so far.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Text;

namespace ZalsaLio.Infrastructure.ApiClient;

public enum QueryStringNullValueHandling
{
	Ignore,
	NameOnly,
	WriteNull,
}

public sealed class QueryStringBuilder
{
	public const string DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS_UTC = "yyyy-MM-ddTHH:mm:ss.fffZ";
	public const string DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS = "yyyy-MM-ddTHH:mm:ss.fff";
	public const string DEFAULT_DATE_TIME_FORMAT_UTC = "yyyy-MM-ddTHH:mm:ssZ";
	public const string DEFAULT_DATE_TIME_FORMAT = "yyyy-MM-ddTHH:mm:ss";
	public const string DEFAULT_DATE_FORMAT = "yyyy-MM-dd";

	private const string UNESCAPED_CHARACTERS = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789-._~:!$'()*,;[]";
	static readonly bool[] _unescapedCharacters = BuildUnescapedCharacters();

	readonly StringBuilder _sb = new StringBuilder();
	readonly byte[] _utf8 = new byte[4];

	public static string FormatDateTime(DateTime value)
	{
		// A value at exactly midnight is written as yyyy-MM-dd only, so its time and Kind are
		// lost. Otherwise the seconds or milliseconds form is chosen, with a trailing Z only for
		// DateTimeKind.Utc.
		if (value == value.Date)
			return value.ToString(DEFAULT_DATE_FORMAT, CultureInfo.InvariantCulture);
		if (value.Millisecond == 0)
			return value.ToString(value.Kind == DateTimeKind.Utc ? DEFAULT_DATE_TIME_FORMAT_UTC : DEFAULT_DATE_TIME_FORMAT, CultureInfo.InvariantCulture);
		return value.ToString(value.Kind == DateTimeKind.Utc ? DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS_UTC : DEFAULT_DATE_TIME_FORMAT_WITH_MILLIS, CultureInfo.InvariantCulture);
	}

	public static string FormatDateTimeOffset(DateTimeOffset value)
		=> value.ToString(value.Millisecond == 0 ? "yyyy-MM-ddTHH:mm:sszzz" : "yyyy-MM-ddTHH:mm:ss.fffzzz", CultureInfo.InvariantCulture);

	/// <summary>
	/// Strings pass through unchanged and dates use the formats above. Other IFormattable values,
	/// such as numbers, use the invariant culture, so 1.5 stays "1.5" on any machine. Anything else
	/// falls back to ToString.
	/// </summary>
	public static string FormatValue(object value) => value switch
	{
		string s => s,
		DateTime dt => FormatDateTime(dt),
		DateTimeOffset dto => FormatDateTimeOffset(dto),
		IFormattable formattable => formattable.ToString(null, CultureInfo.InvariantCulture),
		_ => value.ToString() ?? ""
	};

	private static bool[] BuildUnescapedCharacters()
	{
		var chars = new bool[128];
		foreach (var c in UNESCAPED_CHARACTERS) chars[c] = true;
		return chars;
	}

	public void Add(string name, object value, QueryStringNullValueHandling nullValueHandling = QueryStringNullValueHandling.Ignore)
	{
		if (value == null)
		{
			switch (nullValueHandling)
			{
				case QueryStringNullValueHandling.Ignore: return;
				case QueryStringNullValueHandling.NameOnly: WriteName(name); break;
				case QueryStringNullValueHandling.WriteNull:
				// WriteNull and any undefined enum value both produce name=null.
				default: WriteName(name); _sb.Append("=null"); break;
			}
		}
		else if (!(value is string) && value is IEnumerable items)
		{
			// Strings are IEnumerable of char, so they are excluded above to keep them from
			// expanding letter by letter. A list [1, 2] under the name id gives id=1&id=2, and an
			// empty list adds nothing.
			foreach (var item in items)
			{
				WriteName(name);
				_sb.Append('=');
				WriteValue(item);
			}
		}
		else
		{
			WriteName(name);
			_sb.Append('=');
			WriteValue(value);
		}
	}

	public string QueryString => _sb.ToString();

	void WriteEncoded(string value)
	{
		for (int i = 0; i < value.Length; i++)
		{
			char c = value[i];
			if (c < _unescapedCharacters.Length && _unescapedCharacters[c])
			{
				_sb.Append(c);
				continue;
			}
			// A valid surrogate pair is encoded together as one 4-byte UTF-8 sequence, which is
			// why _utf8 holds 4 bytes. For example, a space becomes %20 and é becomes %C3%A9.
			int codePointLength = char.IsHighSurrogate(c) && i + 1 < value.Length && char.IsLowSurrogate(value[i + 1]) ? 2 : 1;
			int byteCount = Encoding.UTF8.GetBytes(value, i, codePointLength, _utf8, 0);
			for (int b = 0; b < byteCount; b++)
				_sb.Append('%').Append(_utf8[b].ToString("X2", CultureInfo.InvariantCulture));
			i += codePointLength - 1;
		}
	}

	void WriteName(string name)
	{
		if (_sb.Length > 0) _sb.Append('&');
		WriteEncoded(name);
	}

	void WriteValue(object value)
	{
		if (value == null)
		{
			// A null item inside a sequence is written as the literal null, whatever null handling
			// was chosen.
			_sb.Append("null");
			return;
		}
		WriteEncoded(FormatValue(value));
	}
}
