/*
 * Login request body that carries the user name and password as lower-case JSON properties.
 */
using System.Text.Json.Serialization;
namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class AuthenticateUser
	{
		[JsonPropertyName("username")]
		public string UserName { get; set; }
		[JsonPropertyName("password")]
		public string Password { get; set; }
	}
}
