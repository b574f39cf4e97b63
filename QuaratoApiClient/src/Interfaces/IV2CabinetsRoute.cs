using System;
using System.Threading.Tasks;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Interfaces
{
    /// <summary>
    /// Get, Add and Update return no model body, unlike V1. GetFull with ifUpdatedSince is the
    /// conditional read. SetUpdatedAt takes no date, so the stored time comes from the server.
    /// </summary>
    public interface IV2CabinetsRoute
    {
        /// <summary>
        /// Pobiera dane o szafie
        /// </summary>
        Task<ApiResponse<CabinetModel>> Get(string idcab);
        /// <summary>
        /// Pobiera dane o szafie, oraz wszystkie dostępne informacje
        /// </summary>
        /// <param name="ifUpdatedSince">Zwraca dane tylko wtedy, gdy dane na serwerze są nowsze niż przesłana data</param>
        Task<ApiResponse<CabinetFullModel>> GetFull(string idcab, DateTime? ifUpdatedSince = null);
        /// <summary>
        /// Dodaje szafę do systemu
        /// </summary>
        Task<ApiResponse> Add(AddCabinetCommand command);
        /// <summary>
        /// Dodaje szafę do systemu
        /// </summary>
        Task<ApiResponse> Add(CabinetModel model);
        /// <summary>
        /// Aktualizuje dane o szafie
        /// </summary>
        Task<ApiResponse> Update(UpdateCabinetCommand command);
        /// <summary>
        /// Aktualizuje dane o szafie
        /// </summary>
        Task<ApiResponse> Update(CabinetModel model);
        /// <summary>
        /// Uaktualnia datę ostatniej aktualizacji szafy na ustawioną na serwerze.
        /// Używane tylko wtedy, gdy plik w szafie zmienił się bezpośrednio na szafie bez udziału serwera, np.
        /// Dodanie karty p.poż, lub gdy uzytkownik zmienił haslo lub saldo
        /// </summary>
        Task<ApiResponse> SetUpdatedAt(string idcab);
    }
}
