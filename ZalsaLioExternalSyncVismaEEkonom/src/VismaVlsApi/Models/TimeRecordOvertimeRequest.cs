/*
 * Overtime request: the date-range base plus a payout method code and schedule start and end times
 * as strings. It also carries break times as integers, four optional overtime values and optional
 * AdditionalHoursInMinutes.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaVlsApi.Models
{
    public class TimeRecordOvertimeRequest : TimeRecordRequestSimpleBase
    {
        public int OvertimePayOutMethod { get; set; }
        public string ScheduleStartTime { get; set; }
        public string ScheduleEndTime { get; set; }
        public int ScheduledDayBreakTime { get; set; }
        public int ExtraBreakTime { get; set; }
        public int? OvertimeOne { get; set; }
        public int? OvertimeTwo { get; set; }
        public int? OvertimeThree { get; set; }
        public int? OvertimeFour { get; set; }
        public int? AdditionalHoursInMinutes { get; set; }
    }
}
