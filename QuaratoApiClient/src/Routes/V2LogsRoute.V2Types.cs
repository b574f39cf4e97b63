/*
 * Version-2 log route: it adds logs and lists them with optional date and id lower bounds, using
 * "v2/cabinets" paths. Added logs are returned as the deserialized log the server sends back.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2LogsRoute : IV2LogsRoute
    {
        private QuaratoApiClient _client;

        internal V2LogsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse<LogModel>> Add(AddLogCommand command)
        {
            // Uses ToJson, so an empty success body counts as a failure.
            return await _client.Post($"v2/cabinets/{command.Idcab}/logs")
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

        public async Task<ApiResponse<IEnumerable<LogModel>>> List(ListLogsCommandV2 command)
        {
            // Missing filters, or filters with a null From, add no query parameter.
            return await _client.Get($"v2/cabinets/{command.Idcab}/logs")
                .QueryParam("date.from", command.Date?.From)
                .QueryParam("id.from", command.Id?.From)
                .ToJson<IEnumerable<LogModel>>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<IEnumerable<LogModel>>> List(string idcab, DateTime? dateFrom = null, int? idFrom = null)
        {
            // Always creates both filter objects, but a null From is skipped by QueryParam. The
            // resulting query is therefore the same as with the version-1 conditional form.
            return await List(new ListLogsCommandV2 { Idcab = idcab, Date = new DateFilter { From = dateFrom }, Id = new IdFilter { From = idFrom } });
        }
    }
}
