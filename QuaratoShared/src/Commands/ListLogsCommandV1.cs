/*
 * Carries the same log query as ListLogsCommand, but each filter sits in its own object.
 */
using System;

namespace Quarato.Shared.Commands
{
    public class ListLogsCommandV1
    {
        public virtual string Idcab { get; set; }

        /// <summary>
        /// A filter can be missing entirely (Date is null) or present with a null From; callers
        /// must handle both cases.
        /// </summary>
        public virtual DateFilter Date { get; set; }

        public virtual IdFilter Id { get; set; }
    }

    public class DateFilter
    {
        public DateTime? From { get; set; }
    }

    public class IdFilter
    {
        public int? From { get; set; }
    }
}
