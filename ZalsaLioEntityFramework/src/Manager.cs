/*
 * Maps the managerview source through Entity Framework, binding each property to its column with
 * an explicit Column attribute.
 */
using System.ComponentModel.DataAnnotations.Schema;


namespace ZalsaLio.EntityFramework
{
    [Table("managerview")]
    public class Manager
    {
        [Column("id")]
        public int Id { get; set; }

        /// <summary>
        /// CompanyId is a non-nullable int, so a row whose int_company is NULL cannot be
        /// materialized.
        /// </summary>
        [Column("int_company")]
        public int CompanyId { get; set; }

        [Column("str_name")]
        public string Name { get; set; }

        [Column("str_email")]
        public string Email { get; set; }

        [Column("str_phone")]
        public string Phone { get; set; }
    }
}
