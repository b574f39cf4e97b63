/*
 * Counts returned by the generate-logs-for-items call: items and logs created.
 */
namespace Melroro.ApiClient.Responses
{
    public class GenerateLogsForItemsResponse
    {
        public int Items { get; set; }
        public int LogsCreated { get; set; }
    }
}
