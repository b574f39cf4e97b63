/*
 * Other absence request: the date-range base plus a group code, a holiday accrual flag and a
 * quantity type code.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordOtherAbsenceRequest : TimeRecordRequestSimpleBase
    {
        public int OtherAbsenceGroup { get; set; }
        public bool IsHolidayAccruing { get; set; }
        public int OtherAbsenceQuantityType { get; set; }
    }
}
