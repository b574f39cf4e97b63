using ZalsaLio.Core.Services.PreInvoice;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId.Invoice;

public class UpdateDocumentNumberModel : IUpdateDocumentNumberModel
{
    /// <summary>
    /// id is the invoice number from the accounting service and becomes DocumentNumber. writeBackId
    /// identifies the pre-invoice.
    /// </summary>
    public UpdateDocumentNumberModel(int id, int writeBackId)
    {
        InvoiceId = writeBackId; //The invoice are not saved before it is sent, hence the reference will not be the correct one.
        DocumentNumber = id;
    }
    public int InvoiceId { get; }

    public int DocumentNumber { get; }
}
