namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    /// <summary>
    /// Paging information sent with each record of a list; List reads TotalCount from the first one.
    /// </summary>
    public class Metadata
    {
        public int? TotalCount { get; set; }
    }
}
