/*
 * An Entity Framework entity for one timereport_splitting row. Key marks Id as the primary key,
 * and Column attributes map the other properties to snake-case columns.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("timereport_splitting")]
    public class TimeReportSplitting
    {
        /// <summary>
        /// Id has no Column attribute, so its column name comes from the property name.
        /// </summary>
        [Key]
        public int Id { get; set; }

        [Column("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Active is a nullable int rather than a bool, so any truth test must compare its value
        /// explicitly.
        /// </summary>
        [Column("int_active")]
        public int? Active { get; set; }

        [Column("int_overhead_splitsetting")]
        public int? OverheadSplitSetting { get; set; }

        [Column("str_overhead_articleno")]
        public string OverheadArticleNumber { get; set; }

        [Column("int_overhead_margin")]
        public int? OverheadMargin { get; set; }

        [Column("int_skipgeofencing")]
        public int? SkipGeofencing { get; set; }

        [Column("time_created")]
        public DateTime? Created { get; set; }

        [Column("time_modified")]
        public DateTime? Modified { get; set; }
    }
}
