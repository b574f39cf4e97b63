/*
 * An Entity Framework entity for one timereport_splitting_link row, tied to a TimeReportSplitting
 * through GroupId and the TimeReportSplitting navigation property.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("timereport_splitting_link")]
    public class TimeReportSplittingLink
    {
        [Key]
        public int Id { get; set; }

        /// <summary>
        /// ForeignKey names the navigation property, which makes GroupId its foreign key. Because
        /// GroupId is nullable, a link may have no parent.
        /// </summary>
        [ForeignKey("TimeReportSplitting")]
        [Column("int_timereport_splitting")]
        public int? GroupId { get; set; }

        [Column("int_type")]
        public int? Type { get; set; }

        [Column("int_workorder")]
        public int? WorkorderId { get; set; }

        [Column("dec_percentageshare")]
        public decimal? PercentageShare { get; set; }

        /// <summary>
        /// Non-nullable int and bool columns default to 0 and false on a new instance and are
        /// written with those values on insert unless set.
        /// </summary>
        [Column("int_minutes_required_in_zone")]
        public int MinutesRequiredInZone { get; set; }

        [Column("bit_apply_minimum_after")]
        public bool ApplyMinimumChargeAfterwards { get; set; }

        [Column("time_created")]
        public DateTime? Created { get; set; }

        [Column("time_modified")]
        public DateTime? Modified { get; set; }

        public TimeReportSplitting TimeReportSplitting { get; set; } // Navigation property
    }
}
