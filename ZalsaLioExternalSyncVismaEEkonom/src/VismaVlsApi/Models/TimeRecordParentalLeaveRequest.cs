/*
 * Parental leave request: the date-range base plus two flags and an absence time unit code.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordParentalLeaveRequest : TimeRecordRequestSimpleBase
    {
        public bool IsTenDaysAtTheBirthOfChild { get; set; }
        public bool IsHolidayAccruing { get; set; }
        public int AbsenceTimeUnit { get; set; }
    }
}
