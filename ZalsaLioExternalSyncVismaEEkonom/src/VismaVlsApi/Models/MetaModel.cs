/*
 * Paging data for a list reply: current page, page size, total pages and results, plus server UTC
 * time.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class MetaModel
    {
        public int CurrentPage { get; set; }
        public int PageSize { get; set; }
        public int TotalNumberOfPages { get; set; }
        public int TotalNumberOfResults { get; set; }
        public DateTime? ServerTimeUtc { get; set; }
    }
}
