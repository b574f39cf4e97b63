/*
 * Root of every time record request; it carries only the employee id.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public abstract class TimeRecordRequestBase
    {
        public string EmployeeId { get; set; }
    }
}
