/*
 * Maps version-1 cabinet operations onto unprefixed "cabinets" endpoints through the shared
 * request builder. The model overloads copy the identifier, name and alcohol-lock frequency into a
 * command and delegate to the command overloads.
 */
using System;
using System.Threading.Tasks;
using Quarato.ApiClient.Interfaces;
using Quarato.Shared.Commands;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Routes
{
    public class V1CabinetsRoute : IV1CabinetsRoute
    {
        private QuaratoApiClient _client;

        internal V1CabinetsRoute(QuaratoApiClient client)
        {
            _client = client;
        }

        /// <summary>
        /// ifUpdatedSince is dropped from the query when null. ToJsonOrNull turns a success with an
        /// empty body into a successful response with a null Result.
        /// </summary>
        public async Task<ApiResponse<CabinetModelFullV1>> Get(string idcab, DateTime? ifUpdatedSince = null)
        {
            return await _client.Get("cabinets/" + idcab)
                .QueryParam("ifupdatedsince", ifUpdatedSince)
                .ToJsonOrNull<CabinetModelFullV1>()
                .ConfigureAwait(false);
        }

        /// <summary>
        /// Uses ToJson, so a success without a returned cabinet body is reported as a failure.
        /// </summary>
        public async Task<ApiResponse<CabinetModelFullV1>> Add(AddCabinetCommand command)
        {
            return await _client.Post("cabinets")
                .WithJson(command)
                .ToJson<CabinetModelFullV1>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<CabinetModelFullV1>> Add(CabinetModel model)
        {
            return await Add(new AddCabinetCommand
            {
                Idcab = model.Idcab,
                Name = model.Name,
                AlcoholLockFrequency = model.AlcoholLockFrequency
            });
        }

        /// <summary>
        /// The cabinet id in the path is taken from the command, and the whole command is also sent
        /// as the JSON body.
        /// </summary>
        public async Task<ApiResponse<CabinetModelFullV1>> Update(UpdateCabinetCommand command)
        {
            return await _client.Put("cabinets/" + command.Idcab)
                .WithJson(command)
                .ToJson<CabinetModelFullV1>()
                .ConfigureAwait(false);
        }

        public async Task<ApiResponse<CabinetModelFullV1>> Update(CabinetModel model)
        {
            return await Update(new UpdateCabinetCommand
            {
                Idcab = model.Idcab,
                Name = model.Name,
                AlcoholLockFrequency = model.AlcoholLockFrequency
            });
        }

        /// <summary>
        /// A PUT with no body; only the status is reported.
        /// </summary>
        public async Task<ApiResponse> SetUpdatedAt(string idcab)
        {
            return await _client.Put($"cabinets/{idcab}/set-updated-at")
                .Send()
                .ConfigureAwait(false);
        }
    }
}
