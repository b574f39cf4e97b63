/*
 * Hours worked request; it adds no fields to the date-range base.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordHoursWorkedRequest : TimeRecordRequestSimpleBase
    {
    }
}
