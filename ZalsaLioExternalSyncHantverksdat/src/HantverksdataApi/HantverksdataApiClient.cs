/*
 * Reads work orders and users from the Hantverksdata REST API, sending each request through the
 * inherited RestApiCaller with one bearer token fixed at construction. The public GetWorkOrders
 * hands off to a private overload that owns the error handling. An HTTP 401 inside a
 * RequestException triggers one repeat of the same request. Any other failure is rethrown as a
 * plain Exception that keeps the original message and inner exception. GetUsers unwraps the
 * results envelope and does no wrapping of its own.
 */
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Net;
using System.Text.Json;
using ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder;
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class HantverksdataApiClient : RestApiCaller, IHantverksdataApi
    {
        private readonly HeaderAuthorization _authorization;

        /// <summary>
        /// The token becomes a Bearer header authorization that every request of this instance
        /// reuses. It cannot be replaced later.
        /// </summary>
        public HantverksdataApiClient(string baseUrl, string token) : base(baseUrl)
        {
            _authorization = new HeaderAuthorization("Bearer", token);
        }

        public IEnumerable<ImportedWorkorderDto> GetWorkOrders(global::System.DateTime fetchFrom)
        {
            return GetWorkOrders(fetchFrom, false);
        }

        public IEnumerable<User> GetUsers(int entreCompanyId)
        {
            var response = GetData<Response<IEnumerable<User>>>(
                new GetRequest($"Users?companyId={entreCompanyId}", _authorization));

            return response.Results;
        }

        /// <summary>
        /// force is false on entry and true on the retry, so a second 401 falls through to the
        /// rethrow instead of recursing again.
        /// </summary>
        private IEnumerable<ImportedWorkorderDto> GetWorkOrders(global::System.DateTime fetchFrom, bool force)
        {
            try
            {
                // The body is read as a string and parsed here; fetchFrom is formatted as a
                // sortable date and time, independent of the current culture.
                var json = GetData<string>(
                    new GetRequestByNameValueCollection("api/v1/Orders/basicOrderInfo", _authorization, new NameValueCollection()
                    {
                        { "updatedAfterDateTime", fetchFrom.ToString("s", CultureInfo.InvariantCulture) }
                    }));

                return JsonSerializer.Deserialize<List<ImportedWorkorderDto>>(json);
            }
            catch (RequestException exception)
            {
                // Only a WebException that carries an HttpWebResponse yields a status code.
                // Failures without a response leave this null, and they are rethrown.
                var response = (exception.InnerException as WebException)?.Response as HttpWebResponse;
                if (response != null && response.StatusCode == HttpStatusCode.Unauthorized && !force)
                {
                    return GetWorkOrders(fetchFrom, true);
                }

                throw new global::System.Exception(exception.Message, exception);
            }
            catch (global::System.Exception exception)
            {
                throw new global::System.Exception(exception.Message, exception);

            }
        }
    }
}
