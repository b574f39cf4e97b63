/*
 * Convenience steps on top of ApiRequest. They add query parameters from pairs or from a raw query
 * string, and set text, JSON or form bodies. Terminal calls send the request and read the response
 * as text or as JSON, deserialized with the client's JsonSerializerOptions. Both JSON readers copy
 * the raw response text onto results that implement IRawJsonHolder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using ZalsaLio.Core.Types;

namespace ZalsaLio.Infrastructure.ApiClient;

public static class ApiRequestExtensions
{
	public static ApiRequest QueryParam(this ApiRequest request, KeyValuePair<string, object> param, QueryStringNullValueHandling nullValueHandling = QueryStringNullValueHandling.Ignore)
		=> request.QueryParam(param.Key, param.Value, nullValueHandling);


	public static ApiRequest QueryParams(this ApiRequest request, IEnumerable<KeyValuePair<string, object>> parameters, QueryStringNullValueHandling nullValueHandling = QueryStringNullValueHandling.Ignore)
	{
		foreach (var param in parameters)
			request.QueryParam(param, nullValueHandling);
		return request;
	}

	/// <summary>
	/// The string is split by ParseQueryString. So "?a=1&amp;b" adds a=1, plus b with a null value,
	/// which the default Ignore handling then drops.
	/// </summary>
	public static ApiRequest QueryParams(this ApiRequest request, string queryString, QueryStringNullValueHandling nullValueHandling = QueryStringNullValueHandling.Ignore)
		=> request.QueryParams(queryString.ParseQueryString(), nullValueHandling);

	/// <summary>
	/// This goes through WithContent, so WithText, WithJson and WithForm can be used only once
	/// between them per request; a second body throws InvalidOperationException.
	/// </summary>
	public static ApiRequest WithText(this ApiRequest request, string value, string contentType = "text/plain")
	{
		request.WithContent(new StringContent(value, Encoding.UTF8, contentType));
		return request;
	}

	public static ApiRequest WithJson<T>(this ApiRequest request, T value)
		=> request.WithText(MelroroJson.Serialize(value, request.ApiClient.JsonSerializerOptions), contentType: "application/json");

	public static ApiRequest WithForm(this ApiRequest request, IDictionary<string, object> values)
		=> request.WithText(values.ToQueryString(), contentType: "application/x-www-form-urlencoded");

	public static async Task<T> ToJsonOrNull<T>(this ApiRequest request, CancellationToken cancellationToken = default)
		=> await request.Send<T>(async (response, ct) =>
		{
			var resultText = await response.ReadContentAsStringAsync().ConfigureAwait(false);
			// An empty or whitespace-only body yields default(T) rather than an error.
			if (string.IsNullOrWhiteSpace(resultText)) return default;
			var ret = MelroroJson.Deserialize<T>(resultText, request.ApiClient.JsonSerializerOptions);
			if (ret is IRawJsonHolder rawJsonHolder)
			{
				rawJsonHolder.RawJson = resultText;
			}
			return ret;
		}, cancellationToken).ConfigureAwait(false);

	public static async Task<T> ToJson<T>(this ApiRequest request, CancellationToken cancellationToken = default)
		=> await request.Send<T>(async (response, ct) =>
		{
			var resultText = await response.ReadContentAsStringAsync().ConfigureAwait(false);
			// Unlike ToJsonOrNull, an empty body or a JSON null is an error here. Send catches
			// this InvalidDataException and rethrows it as an ApiException.
			if (string.IsNullOrWhiteSpace(resultText)) throw new InvalidDataException("Response content is empty");
			var ret = MelroroJson.Deserialize<T>(resultText, request.ApiClient.JsonSerializerOptions);
			if (ret == null) throw new InvalidDataException("Response content is empty");
			if (ret is IRawJsonHolder rawJsonHolder)
			{
				rawJsonHolder.RawJson = resultText;
			}
			return ret;
		}, cancellationToken).ConfigureAwait(false);

	public static async Task<string> ToText(this ApiRequest request, CancellationToken cancellationToken = default)
		=> await request.Send(async (response, ct) => await response.ReadContentAsStringAsync().ConfigureAwait(false), cancellationToken).ConfigureAwait(false);
}
