/*
 * Travel and expense request; it uses the row-based base unchanged.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordTravelAndExpenseRequest : TimeRecordRequestOtherBase
    {
    }
}
