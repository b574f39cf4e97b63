/*
 * Base for row-based requests: a single date plus a list of pay code rows.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public abstract class TimeRecordRequestOtherBase : TimeRecordRequestBase
    {
        public DateTime Date { get; set; }
        public List<TimeRecordOtherRow> Rows { get; set; }
    }
}
