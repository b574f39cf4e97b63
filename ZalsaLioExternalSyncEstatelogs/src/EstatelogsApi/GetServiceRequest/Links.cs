/*
 * Paging links returned with a listing page; the paging loop reads Meta instead of these.
 */
namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi.GetServiceRequest
{
    public class Links
    {
        public string? Self { get; set; }
        public string? First { get; set; }
        public string? Prev { get; set; }
        public string? Next { get; set; }
        public string? Last { get; set; }
    }
}
