using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Supplier invoice data objects. PK = id
    /// </summary>
    [Table("supplierinvoice_blob")]
    public class SupplierInvoiceBlob
    {
        /// <summary>
        /// Blob ID
        /// </summary>
        [Column("id")]
        public int Id { get; set; }

        /// <summary>
        /// Invoice binary
        /// </summary>
        [Column("bin_invoice")]
        public byte[] Invoice { get; set; }

        /// <summary>
        /// XML binary
        /// </summary>
        [Column("bin_xml")]
        public byte[] Xml { get; set; }

        /// <summary>
        /// Supplier Invoice ID
        /// </summary>
        [Column("int_supplierinvoice")]
        public int SupplierInvoiceId { get; set; }

        /// <summary>
        /// Not nullable, so a row with null here cannot be materialized. New blobs are saved with 0
        /// unless it is set.
        /// </summary>
        [Column("int_ai_parsed")]
        public int int_ai_parsed { get; set; }

    }
}
