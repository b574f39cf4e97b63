/*
 * Declares a service that sets a document number from an invoice id pair, or stores an export
 * error message for an id.
 */
namespace ZalsaLio.Core.Services.PreInvoice;

public interface IPreInvoiceService
{
    void UpdateDocumentNumber(IUpdateDocumentNumberModel updateDocumentNumber);
    void SetExportError(int id, string message);
}

public interface IUpdateDocumentNumberModel
{
    int InvoiceId { get; }
    int DocumentNumber { get; }
}
