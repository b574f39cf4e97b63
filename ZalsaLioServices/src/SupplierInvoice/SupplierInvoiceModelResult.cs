/*
 * Narrows a repository supplier invoice record to the four fields that SupplierInvoiceService.Get
 * returns. Each is read from the wrapped record on demand.
 */
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class SupplierInvoiceModelResult : ISupplierInvoiceModelResponse
    {
        private readonly ISupplierInvoiceDtoResult _supplierInvoice;

        public SupplierInvoiceModelResult(ISupplierInvoiceDtoResult supplierInvoice)
        {
            this._supplierInvoice = supplierInvoice;
        }

        public string InvoiceNumber => this._supplierInvoice.InvoiceNumber;

        public string SupplierName => this._supplierInvoice.SupplierName;

        public int? DocumentNo => this._supplierInvoice.DocumentNo;

        /// <summary>
        /// Status here is an int?, not the SupplierInvoiceStatus enum that UpdateStatusDto carries.
        /// </summary>
        public int? Status => this._supplierInvoice.Status;
    }
}
