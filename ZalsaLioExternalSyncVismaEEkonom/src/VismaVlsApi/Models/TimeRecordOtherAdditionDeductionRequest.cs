/*
 * Addition or deduction request; it uses the row-based base unchanged.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordOtherAdditionDeductionRequest : TimeRecordRequestOtherBase
    {
    }
}
