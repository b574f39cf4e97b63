/*
 * Company and subdivision pair, sent as camel-case JSON when a user's authentication context is
 * switched.
 */
using System.Text.Json.Serialization;
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class AuthContext
	{
		[JsonPropertyName("companyId")]
		public int CompanyId { get; set; }
		[JsonPropertyName("subdivisionId")]
		public int SubdivisionId { get; set; }

	}
}
