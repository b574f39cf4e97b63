/*
 * Pairs an ImportResult with a WorkorderResponse in one reply.
 */
using Melroro.ApiClient.Api.Entities.Workorder.Commands.Import;

namespace Melroro.ApiClient.Responses
{
    public class ImportWorkorderResponse
    {
        public ImportResult ImportResult { get; set; }
        public WorkorderResponse Data { get; set; }
    }
}
