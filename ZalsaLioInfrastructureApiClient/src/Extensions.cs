/*
 * String and HTTP helpers for the client. They parse a query string into name and value pairs,
 * URL-encode a dictionary as a form body, add a trailing slash to a URL, and read a response body
 * as text using the charset from its Content-Type.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web;

namespace ZalsaLio.Infrastructure.ApiClient;

public static class Extensions
{
	public static KeyValuePair<string, object> ParseQueryParam(this string queryParam)
	{
		int index = queryParam.IndexOf('=');
		// A part with no '=' gives its trimmed name, not URL-decoded, with a null value. Otherwise
		// both sides are trimmed and decoded, so "a%20b=c+d" becomes "a b" and "c d".
		return index < 0
			? new KeyValuePair<string, object>(queryParam.Trim(), null)
			: new KeyValuePair<string, object>(HttpUtility.UrlDecode(queryParam.Substring(0, index).Trim()), HttpUtility.UrlDecode(queryParam.Substring(index + 1).Trim()));
	}

	public static IEnumerable<KeyValuePair<string, object>> ParseQueryString(this string queryString)
	{
		if (string.IsNullOrWhiteSpace(queryString)) yield break;
		queryString = queryString.Trim();
		if (queryString.StartsWith("?", StringComparison.Ordinal)) queryString = queryString.Substring(1); // remove leading '?'
		var queryParams = queryString.Split('&');
		foreach (var queryParam in queryParams)
		{
			if (!string.IsNullOrWhiteSpace(queryParam))
				yield return queryParam.ParseQueryParam();
		}
	}

	public static string EnsureTrailingSlash(this string uri)
	{
		if (string.IsNullOrWhiteSpace(uri)) throw new ArgumentException("URL cannot be empty", nameof(uri));
		return uri.EndsWith("/", StringComparison.Ordinal) ? uri : uri + "/";
	}

	/// <summary>
	/// Null values become an empty value, giving "name=" instead of being dropped. Other values
	/// pass through QueryStringBuilder.FormatValue and then HttpUtility.UrlEncode, which writes
	/// spaces as '+'.
	/// </summary>
	public static string ToQueryString(this IDictionary<string, object> values)
		=> string.Join("&", values.Select(kvp => HttpUtility.UrlEncode(kvp.Key) + "=" + HttpUtility.UrlEncode(kvp.Value == null ? "" : QueryStringBuilder.FormatValue(kvp.Value))));

	internal static async Task<string> ReadContentAsStringAsync(this HttpResponseMessage response)
	{
		if (response.Content == null) return "";
		var bytes = await response.Content.ReadAsByteArrayAsync().ConfigureAwait(false);
		if (bytes.Length == 0) return "";
		// A charset in the header picks the decoder, and UTF-8 is used when there is none. A byte
		// order mark at the start of the body overrides either choice.
		var encoding = GetEncoding(response.Content.Headers.ContentType?.CharSet);
		using var reader = new StreamReader(new MemoryStream(bytes), encoding, detectEncodingFromByteOrderMarks: true);
		return reader.ReadToEnd();
	}

	static Encoding GetEncoding(string charset)
	{
		var sanitized = charset?.Trim().Trim('"').Trim();
		if (string.IsNullOrEmpty(sanitized)) return Encoding.UTF8;
		try
		{
			return Encoding.GetEncoding(sanitized);
		}
		catch (ArgumentException ex)
		{
			throw new InvalidOperationException($"The character set '{charset}' in the response Content-Type is not supported.", ex);
		}
	}
}
