/*
 * An Entity Framework entity for one imported_account row. Every property carries an explicit
 * Column attribute, so the C# names, which mix PascalCase and snake-case, can change without
 * touching the mapping.
 */
using System;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("imported_account")]
    public class ImportedAccount
    {
        /// <summary>
        /// Column id backs Id, which EF's naming convention takes as the key; it is the only
        /// non-nullable property.
        /// </summary>
        [Column("id")]
        public int Id { get; set; }

        [Column("int_noexport")]
        public int? NoExport { get; set; }

        [Column("int_company")]
        public int? int_company { get; set; }

        [Column("str_number")]
        public string str_number { get; set; }

        [Column("str_text")]
        public string str_text { get; set; }

        [Column("time_created")]
        public Nullable<DateTime> time_created { get; set; }

        [Column("time_modified")]
        public Nullable<DateTime> time_modified { get; set; }

        [Column("int_projectallowed")]
        public Nullable<int> int_projectallowed { get; set; }

        [Column("int_profitcentreallowed")]
        public Nullable<int> int_profitcentreallowed { get; set; }

        [Column("int_nodelete")]
        public Nullable<int> int_nodelete { get; set; }

        /// <summary>
        /// A nullable Guid, so a row may have no guid_id, and any lookup by it must handle null.
        /// </summary>
        [Column("guid_id")]
        public Nullable<Guid> guid_id { get; set; }

        [Column("int_inactive")]
        public Nullable<int> int_inactive { get; set; }
    }
}
