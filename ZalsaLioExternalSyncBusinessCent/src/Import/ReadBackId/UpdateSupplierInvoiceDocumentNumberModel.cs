/*
 * Exposes a Business Central purchase invoice as the supplier invoice id and document number to
 * write back. Both use int.Parse on every read, so non-numeric or out-of-range text throws.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ReadBackId;

public class UpdateSupplierInvoiceDocumentNumberModel : IUpdateDocumentNumberModel
{
    private readonly PurchaseInvoice _supplierInvoiceId;

    public UpdateSupplierInvoiceDocumentNumberModel(PurchaseInvoice supplierInvoiceId)
    {
        _supplierInvoiceId = supplierInvoiceId;
    }

    /// <summary>
    /// ImportReadBackId also uses this id to fetch the invoice blob.
    /// </summary>
    public int SupplierInvoiceId => int.Parse(_supplierInvoiceId.SupplierInvoiceId);
    public int DocumentNumber => int.Parse(_supplierInvoiceId.DocumentNumber);
}
