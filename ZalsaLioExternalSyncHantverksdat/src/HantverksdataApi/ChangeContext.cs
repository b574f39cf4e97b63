/*
 * Request body that wraps an AuthContext under the JSON key authContext.
 */
using System.Text.Json.Serialization;
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class ChangeContext
	{
		[JsonPropertyName("authContext")]
		public AuthContext AuthContext { get; set; }
	}
}
