/*
 * Time bank request: the date-range base plus payout source and method codes.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordTimeBankRequest : TimeRecordRequestSimpleBase
    {
        public int PayOutSource { get; set; }
        public int CompPayoutMethod { get; set; }
    }
}
