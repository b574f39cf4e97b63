using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    /// <summary>
    /// Unlike the V1 logs route, Add here returns no log to the caller.
    /// </summary>
    public class V2LogsRoute : IV2LogsRoute
    {
        readonly QuaratoApiClient _client;

        internal V2LogsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        /// <summary>
        /// Dodaje log do systemu
        /// </summary>
        public async Task<ApiResponse> Add(AddLogCommand command)
        {
            // The cabinet id from the command builds the path and is sent again in the body.
            return await _client
                .Post($"v2/cabinets/{command.Idcab}/logs")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje log do systemu
        /// </summary>
        public async Task<ApiResponse> Add(string idcab, LogModel model) => await Add(new AddLogCommand
        {
            Idcab = idcab,
            KeyTag = model.KeyTag,
            LogType = model.LogType,
            Time = model.Time,
            UserTag = model.UserTag
        });

        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        public async Task<ApiResponse<IEnumerable<LogModel>>> List(ListLogsCommand command)
        {
            // The query keys DateFrom and IdFrom are literal strings, so renaming the command
            // properties does not rename them. Both filters are optional and independent of each
            // other.
            return await _client
                .Get($"v2/cabinets/{command.Idcab}/logs")
                .QueryParam("DateFrom", command.DateFrom)
                .QueryParam("IdFrom", command.IdFrom)
                .ToJson<IEnumerable<LogModel>>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        public async Task<ApiResponse<IEnumerable<LogModel>>> List(string idcab, DateTime? dateFrom = null, int? idFrom = null) => await List(new ListLogsCommand
        {
            Idcab = idcab,
            DateFrom = dateFrom,
            IdFrom = idFrom
        });
    }
}
