/*
 * Base for date-range requests: start and end dates, a registration method code and minutes per
 * day.
 */
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public abstract class TimeRecordRequestSimpleBase : TimeRecordRequestBase
    {
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public int ShortcutRegistrationMethod { get; set; }
        public int MinutesOfDay { get; set; }
    }
}
