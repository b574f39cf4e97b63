/*
 * Sends new orders to a web endpoint by posting them through a REST caller. The token travels as a
 * query-string parameter. Reading loading receipts is not available from this source.
 */
using System.Collections.Generic;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.ExternalSync.Briterix.BriterixApi.Models;

namespace ZalsaLio.ExternalSync.Briterix.BriterixApi
{
    public class BriterixWebApi : RestApiCaller, IBriterixApi
    {
        private readonly IAuthorization _authorization;

        /// <summary>
        /// Appends a slash to the base URL only when one is missing. The relative endpoint name is
        /// then added after it.
        /// </summary>
        public BriterixWebApi(string url, string token) : base(url + (url.EndsWith("/") ? "" : "/"))
        {
            _authorization = new QueryStringAuthorization("key", token);
        }

        public IEnumerable<LoadingReceipt> GetLoadingReceipts()
        {
            throw new System.NotSupportedException();
        }

        public void NewOrder(INewBriterixOrderDto orderDto)
        {
            // The response is read as a string and discarded. Any failure raised by the call
            // reaches the caller, ExportProject.Export, which records it.
            PostData<string>(new PostObjectRequest("setNewOrder.php", _authorization, orderDto));
        }
    }
}
