using System;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// In V1, Get, Add and Update all return the full cabinet model, while SetUpdatedAt returns no
    /// payload.
    /// </summary>
    public interface IV1CabinetsRoute
    {
        /// <summary>
        /// One Get serves both plain and conditional reads. V2 splits these into Get and GetFull.
        /// </summary>
        Task<ApiResponse<CabinetModelFullV1>> Get(string idcab, DateTime? ifUpdatedSince = null);
        Task<ApiResponse<CabinetModelFullV1>> Add(AddCabinetCommand command);
        Task<ApiResponse<CabinetModelFullV1>> Add(CabinetModel model);
        Task<ApiResponse<CabinetModelFullV1>> Update(UpdateCabinetCommand command);
        Task<ApiResponse<CabinetModelFullV1>> Update(CabinetModel model);
        /// <summary>
        /// Uaktualnia datę ostatniej aktualizacji szafy na ustawioną na serwerze.
        /// Używane tylko wtedy, gdy plik w szafie zmienił się bezpośrednio na szafie bez udziału serwera, np.
        /// Dodanie karty p.poż, lub gdy uzytkownik zmienił haslo lub saldo
        /// </summary>
        Task<ApiResponse> SetUpdatedAt(string idcab);
    }
}
