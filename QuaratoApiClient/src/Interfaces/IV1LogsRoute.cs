using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// Add returns the stored log, unlike V2. List takes the V1 command, and the plain overload
    /// leaves each filter null unless it is given.
    /// </summary>
    public interface IV1LogsRoute
    {
        /// <summary>
        /// Dodaje log do systemu, po czym go zwraca
        /// </summary>
        Task<ApiResponse<LogModel>> Add(AddLogCommand command);
        /// <summary>
        /// Dodaje log do systemu, po czym go zwraca
        /// </summary>
        Task<ApiResponse<LogModel>> Add(string idcab, LogModel model);
        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        Task<ApiResponse<IEnumerable<LogModel>>> List(ListLogsCommandV1 command);
        /// <summary>
        /// Pobiera historię logów z danej szafy
        /// </summary>
        /// <param name="dateFrom">Ignoruje logi starsze niż zadana data</param>
        /// <param name="idFrom">Ignoruje logi sprzed danego identyfikatora</param>
        Task<ApiResponse<IEnumerable<LogModel>>> List(string idcab, DateTime? dateFrom = null, int? idFrom = null);
    }
}
