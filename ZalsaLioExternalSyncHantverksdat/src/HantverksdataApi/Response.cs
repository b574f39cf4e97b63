/*
 * Generic envelope whose results JSON property holds the payload, such as the user list from
 * GetUsers.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class Response<T>	
	{
		[JsonPropertyName("results")]
		public T Results { get; set; }
	}
}
