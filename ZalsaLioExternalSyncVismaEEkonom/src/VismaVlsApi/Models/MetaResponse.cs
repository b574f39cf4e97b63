/*
 * Pairs paging metadata with one page of items of type T.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class MetaResponse<T>
    {
        public MetaModel Meta { get; set; }
        public List<T> Data { get; set; }
    }
}
