/*
 * Sick leave request: the date-range base plus the DontCreateKarens flag.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordSickLeaveRequest : TimeRecordRequestSimpleBase
    {
        public bool DontCreateKarens { get; set; }
    }
}
