/*
 * Version-2 counterpart of the cabinet route: the same operations on "v2/cabinets" paths,
 * returning the version-2 full cabinet model. The model overloads build the same command fields as
 * version 1.
 */
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V2CabinetsRoute : IV2CabinetsRoute
    {
        private readonly QuaratoApiClient _client;

        internal V2CabinetsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        public async Task<ApiResponse<CabinetModelFullV2>> Get(string idcab)
        {
            // ToJsonOrNull makes an empty success body a successful response with a null Result.
            return await _client.Get($"v2/cabinets/{idcab}")
                .ToJsonOrNull<CabinetModelFullV2>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<CabinetModelFullV2>> Add(AddCabinetCommand command)
        {
            // ToJson treats a success without a cabinet body as a failure.
            return await _client.Post("v2/cabinets")
                .WithJson(command)
                .ToJson<CabinetModelFullV2>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<CabinetModelFullV2>> Add(CabinetModel model)
        {
            return await Add(new AddCabinetCommand
            {
                Idcab = model.Idcab,
                Name = model.Name,
                AlcoholLockFrequency = model.AlcoholLockFrequency
            });
        }

        public async Task<ApiResponse<CabinetModelFullV2>> Update(UpdateCabinetCommand command)
        {
            // The cabinet id in the path comes from the command, which is also the JSON body.
            return await _client.Put($"v2/cabinets/{command.Idcab}")
                .WithJson(command)
                .ToJson<CabinetModelFullV2>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<CabinetModelFullV2>> Update(CabinetModel model)
        {
            return await Update(new UpdateCabinetCommand
            {
                Idcab = model.Idcab,
                Name = model.Name,
                AlcoholLockFrequency = model.AlcoholLockFrequency
            });
        }

        public async Task<ApiResponse> SetUpdatedAt(string idcab)
        {
            // A PUT with no body; only the status is reported.
            return await _client.Put($"v2/cabinets/{idcab}/set-updated-at")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
