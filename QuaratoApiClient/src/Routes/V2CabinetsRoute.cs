using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    /// <summary>
    /// Each method builds one v2 request on the shared client and awaits it with
    /// ConfigureAwait(false), so the continuation does not return to the caller's context.
    /// </summary>
    public class V2CabinetsRoute : IV2CabinetsRoute
    {
        readonly QuaratoApiClient _client;

        internal V2CabinetsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        /// <summary>
        /// Pobiera dane o szafie
        /// </summary>
        public async Task<ApiResponse<CabinetModel>> Get(string idcab)
        {
            // This code does not escape idcab before placing it in the path, so it must already be
            // a valid path segment.
            return await _client
                .Get($"v2/cabinets/{idcab}")
                .ToJson<CabinetModel>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Pobiera dane o szafie, oraz wszystkie dostępne informacje
        /// </summary>
        /// <param name="ifUpdatedSince">Zwraca dane tylko wtedy, gdy dane na serwerze są nowsze niż przesłana data</param>
        public async Task<ApiResponse<CabinetFullModel>> GetFull(string idcab, System.DateTime? ifUpdatedSince = null)
        {
            // A null ifUpdatedSince is handed to QueryParam unchanged, and this method supplies no
            // default date.
            return await _client
                .Get($"v2/cabinets/{idcab}/full")
                .QueryParam("ifupdatedsince", ifUpdatedSince)
                .ToJson<CabinetFullModel>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje szafę do systemu
        /// </summary>
        public async Task<ApiResponse> Add(AddCabinetCommand command)
        {
            // The collection route carries no id, so the cabinet id reaches the server only inside
            // the JSON body.
            return await _client
                .Post($"v2/cabinets")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Dodaje szafę do systemu
        /// </summary>
        public async Task<ApiResponse> Add(CabinetModel model) => await Add(new AddCabinetCommand
        {
            Idcab = model.Idcab,
            Name = model.Name,
            AlcoholLockFrequency = model.AlcoholLockFrequency
        });

        /// <summary>
        /// Uaktualnia dane o szafie
        /// </summary>
        public async Task<ApiResponse> Update(UpdateCabinetCommand command)
        {
            // The target cabinet is taken from command.Idcab, so that field must be set. It is
            // also sent again in the body.
            return await _client
                .Put($"v2/cabinets/{command.Idcab}")
                .WithJson(command)
                .Send()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Uaktualnia dane o szafie
        /// </summary>
        public async Task<ApiResponse> Update(CabinetModel model) => await Update(new UpdateCabinetCommand
        {
            Idcab = model.Idcab,
            Name = model.Name,
            AlcoholLockFrequency = model.AlcoholLockFrequency
        });

        /// <summary>
        /// Uaktualnia datę ostatniej aktualizacji szafy na ustawioną na serwerze.
        /// Używane tylko wtedy, gdy plik w szafie zmienił się bezpośrednio na szafie bez udziału serwera, np.
        /// Dodanie karty p.poż, lub gdy uzytkownik zmienił haslo lub saldo
        /// </summary>
        public async Task<ApiResponse> SetUpdatedAt(string idcab)
        {
            // The PUT has no body, so the client sends no date of its own.
            return await _client
                .Put($"v2/cabinets/{idcab}/set-updated-at")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
