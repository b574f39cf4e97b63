using Serilog;
using System;
using System.Net;

namespace ZalsaLio.ValbeTra.IntegrationHelper.v1
{
    public partial class IntegrationHelper
    {
        /// <summary>
        /// Calls send with the "type token" header. On 401 the token is dropped, rewind (when
        /// given) prepares the retry, and send runs once more with a new token. When rewind
        /// returns false the 401 is rethrown.
        /// </summary>
        private T SendWithToken<T>(Func<string, T> send, Func<bool> rewind = null)
        {
            try
            {
                return send(AuthorizationHeader(Token));
            }
            catch (WebException e) when (StatusCode(e) == HttpStatusCode.Unauthorized)
            {
                e.Response?.Close();
                Log.Information("Unauthorized [{BaseUrl}]: {Username}, authenticating again", BASE_URL, USERNAME);
                Token = null;
                if (rewind != null && !rewind())
                    throw;
                return send(AuthorizationHeader(Token));
            }
        }
    }
}
