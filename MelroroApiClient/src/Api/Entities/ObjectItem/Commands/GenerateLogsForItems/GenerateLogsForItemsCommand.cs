/*
 * Carries the item ids and the regenerate flag that are serialized as the generate-logs-for-items
 * POST body.
 */
using System.Collections.Generic;

namespace Melroro.ApiClient.Api.Entities.ObjectItem.Commands.GenerateLogsForItems
{
    public class GenerateLogsForItemsCommand
    {
        public bool Regenerate { get; set; }
        public List<int> ObjectItemIds { get; set; } = new List<int>();
    }
}
