/*
 * Contract for schemes that add credentials to a request just before ApiRequest sends it.
 */
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace ZalsaLio.Infrastructure.ApiClient;

public interface IApiAuthentication
{
	Task Authenticate(HttpRequestMessage request, CancellationToken cancellationToken);
}
