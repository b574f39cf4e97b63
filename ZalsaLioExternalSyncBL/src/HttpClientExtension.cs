/*
 * Lets an HttpClient be authenticated inline. It awaits the given authentication and returns
 * whatever client Authenticate yields.
 */
using ZalsaLio.ExternalSync.BL.Authentication;
using System.Net.Http;
using System.Threading.Tasks;

namespace ZalsaLio.ExternalSync.BL
{
	public static class HttpClientExtension
	{
		public static async Task<HttpClient> UsingAuthentication(this HttpClient client, IAuthentication authentication)
		{
			return await authentication.Authenticate(client);
		}
	}
}
