/*
 * Per-file upload result carrying a success flag, error text and a nested FileInfoResponse.
 */
namespace Melroro.ApiClient.Responses
{
    public class AddFileResponse
    {
        public string Filename { get; set; }
        public bool Success { get; set; }
        public string Error { get; set; }
        public FileInfoResponse FileInfo { get; set; }
    }
}
