/*
 * Adds and lists version-1 log entries under a cabinet. Listing turns optional date and id lower
 * bounds into query parameters. Added logs are returned as the deserialized log the server sends
 * back.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V1LogsRoute : IV1LogsRoute
    {
        private QuaratoApiClient _client;

        internal V1LogsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse<LogModel>> Add(AddLogCommand command)
        {
            // Uses ToJson, so an empty success body counts as a failure.
            return await _client.Post($"cabinets/{command.Idcab}/logs")
                .WithJson(command)
                .ToJson<LogModel>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<LogModel>> Add(string idcab, LogModel model)
        {
            return await Add(new AddLogCommand
            {
                Idcab = idcab,
                KeyTag = model.KeyTag,
                LogType = model.LogType,
                Time = model.Time,
                UserTag = model.UserTag
            });
        }

        public async Task<ApiResponse<IEnumerable<LogModel>>> List(ListLogsCommandV1 command)
        {
            // A missing filter, or a filter with a null From, adds no parameter. With no filters
            // the request is a plain GET of the logs path.
            return await _client.Get($"cabinets/{command.Idcab}/logs")
                .QueryParam("date.from", command.Date?.From)
                .QueryParam("id.from", command.Id?.From)
                .ToJson<IEnumerable<LogModel>>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<IEnumerable<LogModel>>> List(string idcab, DateTime? dateFrom = null, int? idFrom = null)
        {
            // Filter objects are created only when a value is present; for example, dateFrom set
            // and idFrom null sends only date.from.
            return await List(new ListLogsCommandV1 { Idcab = idcab, Date = dateFrom.HasValue ? new DateFilter { From = dateFrom } : null, Id = idFrom.HasValue ? new IdFilter { From = idFrom } : null });
        }
    }
}
