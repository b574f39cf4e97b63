/*
 * Holds an imported invoice document as raw bytes, next to its company and document number.
 */
namespace ZalsaLio.EntityFramework
{
    public class imported_invoice_file
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        public int? int_documentno { get; set; }
        public byte[] bin_invoice { get; set; }
    }
}
