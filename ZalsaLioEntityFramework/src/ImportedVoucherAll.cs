/*
 * An Entity Framework entity for one row of imported_voucher_all, with every property bound to its
 * column by an explicit Column attribute, so most C# names differ from the stored snake-case
 * names. Id is the only non-nullable member. The key property appears near the end of the class,
 * and its position has no effect on the mapping.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("imported_voucher_all")]
    public class ImportedVoucherAll
    {
        [Column("int_documentno")]
        public int? DocumentNumber { get; set; }

        [Column("str_type")]
        public string Type { get; set; }

        [Column("int_company")]
        public int? CompanyId { get; set; }

        /// <summary>
        /// Date is a string mapped to time_date, so EF does no date conversion, and ordering by it
        /// is textual.
        /// </summary>
        [Column("time_date")]
        public string Date { get; set; }

        [Column("str_info")]
        public string Info { get; set; }

        [Column("dec_sum")]
        public decimal? Sum { get; set; }

        [Column("int_project0")]
        public int? Project0 { get; set; }

        [Column("int_project1")]
        public int? Project1 { get; set; }

        [Column("int_project2")]
        public int? Project2 { get; set; }

        [Column("str_yearid")]
        public string YearId { get; set; }

        /// <summary>
        /// Two verification columns exist side by side: int_verification as a nullable int and
        /// str_verification as a string. Both keep their column names as property names.
        /// </summary>
        [Column("int_verification")]
        public int? int_verification { get; set; }

        [Column("int_row")]
        public int? RowId { get; set; }

        [Column("int_nodelete")]
        public int? NoDelete { get; set; }

        [Column("id")]
        public int Id { get; set; }

        [Column("str_account_number")]
        public string AccountNumber { get; set; }

        [Column("int_deleted")]
        public int? Deleted { get; set; }

        [Column("guid_id")]
        public Guid? Guid { get; set; }

        [Column("str_project")]
        public string Project { get; set; }

        [Column("str_dim3")]
        public string Dimension3 { get; set; }

        [Column("str_dim4")]
        public string Dimension4 { get; set; }

        [Column("str_dim5")]
        public string Dimension5 { get; set; }

        [Column("str_dim6")]
        public string Dimension6 { get; set; }

        [Column("str_dim7")]
        public string Dimension7 { get; set; }

        [Column("str_verification")]
        public string str_verification { get; set; }
    }
}
