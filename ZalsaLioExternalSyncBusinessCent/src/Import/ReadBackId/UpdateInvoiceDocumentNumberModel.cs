/*
 * Exposes a Business Central sales invoice as the pre-invoice id and document number to write
 * back. Both are parsed with int.Parse on every read, so non-numeric or out-of-range text throws.
 */
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ReadBackId;

public class UpdateInvoiceDocumentNumberModel : IUpdateDocumentNumberModel
{
    private readonly SalesInvoice _salesInvoice;

    public UpdateInvoiceDocumentNumberModel(SalesInvoice salesInvoice)
    {
        _salesInvoice = salesInvoice;
    }

    public int InvoiceId => int.Parse(_salesInvoice.PreInvoiceId);
    public int DocumentNumber => int.Parse(_salesInvoice.DocumentNumber);
}
