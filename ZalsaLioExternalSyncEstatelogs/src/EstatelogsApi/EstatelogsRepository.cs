/*
 * Reads service requests from the remote REST API through RestApiCaller, using the base URL given
 * at construction. The token is turned into one header authorization that every request from this
 * instance reuses. GetServiceRequests walks the paged listing lazily and yields items as they
 * arrive. CreateUpdateServiceRequestStatusData turns a status update input into an anonymous
 * request body.
 */
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest;
using ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.UpdateServiceRequestStatus;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using System;
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using Melroro.Tools.RestApi.Interfaces;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi
{
    public partial class EstatelogsRepository : RestApiCaller, IEstatelogsRepository
    {
        private readonly IAuthorization _authorization;
        private readonly ILogger _logger;
        public EstatelogsRepository(string baseUrl, string token, ILogger<EstatelogsRepository> logger) : base(baseUrl)
        {
            _logger = logger;
            // Built once here and passed to each GetRequest, so the token cannot change for the
            // lifetime of this instance.
            _authorization = new HeaderAuthorization("Token", token);
        }

        /// <summary>
        /// An iterator, so nothing is sent until enumeration starts, and the next page is requested
        /// only after the current page's items are consumed. Errors from GetData therefore surface
        /// while the caller enumerates, not at this call.
        /// </summary>
        public IEnumerable<GetServiceRequest.ServiceRequest> GetServiceRequests(DateTime? fetchFrom = default)
        {
            var page = 1;

            while (true)
            {
                // Rebuilt for every page, so each page request carries the same filters.
                var apendix = "&status=new";

                if (fetchFrom.HasValue)
                {
                    // The time is formatted as text with a space between date and time and goes
                    // into the query string as built here.
                    apendix += $"&createdDatetimeStart={fetchFrom.Value.ToString("yyyy-MM-dd HH:mm:ss")}";
                }

                var path = $"service-requests/?page={page}{apendix}";

                var response = GetData<ServiceRequestDtoResult>(new GetRequest(path, _authorization));

                foreach (var item in response.Data)
                {
                    yield return item;
                }

                // Stops once the reported page count is reached; with Pages 3, pages 1, 2 and 3
                // are fetched. Pages of 0 or 1 ends after the first request.
                if (response.Meta.Pages <= page)
                {
                    yield break;
                }

                page += 1;
            }
        }

        private static object CreateUpdateServiceRequestStatusData(IUpdateServiceRequestStatusDto statusDto)
        {
            // Two shapes so minutes_taken is left out entirely when no minutes are known, rather
            // than sent as null; a null message is sent as an empty string in both.
            if (statusDto.MinutesTaken.HasValue)
            {
                return new
                {
                    message = statusDto.Message ?? string.Empty,
                    status = statusDto.Status,
                    minutes_taken = statusDto.MinutesTaken.Value,
                    workorder_id = statusDto.WorkorderId,
                    transform_to_client_material = true
                };
            }

            return new
            {
                message = statusDto.Message ?? string.Empty,
                status = statusDto.Status,
                workorder_id = statusDto.WorkorderId,
                transform_to_client_material = true,
            };
        }
    }
}
