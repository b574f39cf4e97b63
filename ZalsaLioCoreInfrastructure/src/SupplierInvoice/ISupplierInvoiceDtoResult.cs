/*
 * Summarises a stored supplier invoice. Status is a plain int? here, not the SupplierInvoiceStatus
 * enum.
 */
namespace ZalsaLio.Core.Infrastructure.SupplierInvoice;

public interface ISupplierInvoiceDtoResult
{
    string SupplierName { get; }
    string InvoiceNumber { get; }
    int? DocumentNo { get; }
    int? Status { get; }
}
