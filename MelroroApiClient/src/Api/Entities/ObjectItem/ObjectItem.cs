/*
 * Builds a generate-logs-for-items command from the caller's ids and flag, posts it as JSON
 * through the shared client, and returns the client's response wrapper unchanged.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Melroro.ApiClient.Api.Entities.ObjectItem.Commands.GenerateLogsForItems;
using Melroro.ApiClient.Client;
using Melroro.ApiClient.Responses;

namespace Melroro.ApiClient.Api.Entities.ObjectItem
{
    /// <summary>
    /// A new instance is built on each access to ValbeTraClient.ObjectItem; it holds only the
    /// client and the logger.
    /// </summary>
    internal class ObjectItem : IObjectItemEndpoints
    {
        private readonly Client.ValbeTraClient _valbeTraClient;
        private readonly ILogger _logger;

        internal ObjectItem(Client.ValbeTraClient valbeTraClient, ILogger logger)
        {
            _valbeTraClient = valbeTraClient;
            _logger = logger;
        }

        /// <summary>
        /// ToList enumerates the ids once, at call time, so a lazy sequence is evaluated here and a
        /// null sequence makes ToList throw. HTTP failures come back as a failed ApiResponse, not
        /// as an exception.
        /// </summary>
        public async Task<ApiResponse<GenerateLogsForItemsResponse>> GenerateLogsForItems(IEnumerable<int> objectItemIds, bool regenerate = false)
        {
            var query = new GenerateLogsForItemsCommand()
                        {
                            ObjectItemIds = objectItemIds.ToList(),
                            Regenerate = regenerate
                        };

            return await _valbeTraClient.Post<GenerateLogsForItemsResponse, GenerateLogsForItemsCommand>($"/v1/object-item/commands/generate-logs-for-items", query);
        }
    }
}
