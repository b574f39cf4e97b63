/*
 * Paging counters of a list response; Import.Article stops fetching once total products are held.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Metadata {
        public int total { get; set; }
        public int limit { get; set; }
        public int offset { get; set; }
    }
}
