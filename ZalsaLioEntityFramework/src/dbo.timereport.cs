/*
 * Maps one time report row to the timereport table through data annotations. [Table] names the
 * table, [Key] marks Id as the primary key, and each [Column] binds a readable property name to a
 * prefixed column name. Code in the same assembly builds new reports through Create, which ties
 * the report to a workorder, stamps creation and modification times, and then lets a
 * caller-supplied callback fill in the rest. The public parameterless constructor leaves every
 * property at its default: Id 0 and the rest null.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("timereport")]
    public class TimeReport
    {
        [Key]
        public int Id { get; set; }

        /// <summary>
        /// The mapping uses the [Column] string, not the property name, so a property can be
        /// renamed without touching the database as long as its column string stays the same.
        /// </summary>
        [Column("int_workorder")]
        public Nullable<int> WorkorderId { get; set; }

        [Column("int_salesman")]
        public Nullable<int> Salesman { get; set; }

        [Column("str_description")]
        public string Description { get; set; }

        [Column("time_date")]
        public Nullable<System.DateTime> Date { get; set; }

        [Column("int_category")]
        public Nullable<int> Category { get; set; }

        [Column("int_status")]
        public Nullable<int> Status { get; set; }

        [Column("time_created")]
        public Nullable<System.DateTime> Created { get; set; }

        [Column("time_modified")]
        public Nullable<System.DateTime> Modified { get; set; }

        [Column("str_comment")]
        public string Comment { get; set; }

        [Column("str_other")]
        public string Other { get; set; }

        [Column("str_diary")]
        public string Diary { get; set; }

        /// <summary>
        /// Start and end times are strings, not DateTime, so no format is enforced and comparing
        /// them compares text.
        /// </summary>
        [Column("str_starttime")]
        public string StartTime { get; set; }

        [Column("str_endtime")]
        public string EndTime { get; set; }

        [Column("int_mobile")]
        public Nullable<int> Mobile { get; set; }

        [Column("int_nextattester")]
        public Nullable<int> NextAttester { get; set; }

        [Column("str_invoicetext")]
        public string InvoiceText { get; set; }

        [Column("int_vehicle")]
        public Nullable<int> Vehicle { get; set; }

        [Column("time_status0")]
        public Nullable<System.DateTime> Status0 { get; set; }

        [Column("time_status1")]
        public Nullable<System.DateTime> Status1 { get; set; }

        [Column("time_status2")]
        public Nullable<System.DateTime> Status2 { get; set; }

        [Column("time_status3")]
        public Nullable<System.DateTime> Status3 { get; set; }

        [Column("time_status4")]
        public Nullable<System.DateTime> Status4 { get; set; }

        [Column("time_status5")]
        public Nullable<System.DateTime> Status5 { get; set; }

        [Column("int_breakminutes")]
        public Nullable<int> BreakMinutes { get; set; }

        [Column("time_signed")]
        public Nullable<System.DateTime> Signed { get; set; }

        [Column("int_split")]
        public Nullable<int> Split { get; set; }

        [Column("int_split_reference")]
        public Nullable<int> SplitReference { get; set; }

        public TimeReport()
        {
        }

        /// <summary>
        /// This constructor is reachable only through Create, and a null workorder throws
        /// NullReferenceException at workorder.Id. DateTime.Now gives local time and is read twice,
        /// so Created and Modified can differ by a few ticks.
        /// </summary>
        private TimeReport(Workorder workorder)
        {
            this.WorkorderId = workorder.Id;
            this.Created = DateTime.Now;
            this.Modified = DateTime.Now;
        }

        internal static TimeReport Create(Workorder workorder, System.Action<TimeReport> properties = null)
        {
            var i = new TimeReport(workorder);
            // The callback runs after the defaults are set, so it can override WorkorderId,
            // Created or Modified. Without a callback, the report carries only those three values.
            if (properties != null)
                properties(i);

            return i;
        }
    }
}
