using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// Logs can only be added and listed here; there is no update or delete. Both list filters are
    /// optional.
    /// </summary>
    public interface IV2LogsRoute
    {
        /// <summary>
        /// Dodaje log do systemu
        /// </summary>
        Task<ApiResponse> Add(AddLogCommand command);
        /// <summary>
        /// Dodaje log do systemu
        /// </summary>
        Task<ApiResponse> Add(string idcab, LogModel model);
        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        Task<ApiResponse<IEnumerable<LogModel>>> List(ListLogsCommand command);
        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        Task<ApiResponse<IEnumerable<LogModel>>> List(string idcab, DateTime? dateFrom = null, int? idFrom = null);
    }
}
