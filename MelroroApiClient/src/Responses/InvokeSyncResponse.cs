/*
 * Sync reply holding a key, a changes flag and error text.
 */
namespace Melroro.ApiClient.Responses
{
    public class InvokeSyncResponse
    {
        public string SyncKey { get; set; }
        public bool Changes { get; set; }
        public string Error { get; set; }
    }
}
