/*
 * Exposes a supplier invoice entity through the result interface by reading its fields on each
 * access instead of copying them.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.SupplierInvoice
{
    public class SupplierInvoiceDtoResult : ISupplierInvoiceDtoResult
    {
        private readonly EntityFramework.SupplierInvoice _supplierInvoice;
        public SupplierInvoiceDtoResult(EntityFramework.SupplierInvoice supplierInvoice)
        {
            _supplierInvoice = supplierInvoice;
        }

        /// <summary>
        /// Unlike DocumentNo and Status, these two read the entity without a null check.
        /// </summary>
        public string SupplierName => _supplierInvoice.str_supplier_name;
        public string InvoiceNumber => _supplierInvoice.str_invoice_number;
        public int? DocumentNo => _supplierInvoice?.int_documentno;
        public int? Status => _supplierInvoice?.int_status;
    }
}
