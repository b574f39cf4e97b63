/*
 * Declares supplier invoice storage: status and document-number updates through small DTOs, adding
 * full invoices, recording export errors, and reading a blob, summary or attachment by int id.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.SupplierInvoice;

public interface ISupplierInvoiceRepository
{
    void UpdateStatus(IUpdateStatusDto dto);
    void UpdateDocumentNumber(IUpdateDocumentNumberDto dto);
    void Add(ISupplierInvoiceDto dto);
    void SetExportError(int id, string message);
    void SetLocalSum(int supplierInvoiceId, decimal rate);
    byte[] GetBlob(int supplierInvoiceId);
    ISupplierInvoiceDtoResult Get(int supplierInvoiceId);
    ISupplierInvoiceAttachmentDtoResult GetAttachment(int supplierInvoiceId);
    void CreateExistingSupplierInvoiceArticleLines();
}

/// <summary>
/// Pairs an invoice id with a new document number, both non-nullable ints.
/// </summary>
public interface IUpdateDocumentNumberDto
{
    int SupplierInvoiceId { get; }
    int DocumentNumber { get; }
}

public interface IUpdateStatusDto
{
    int SupplierInvoiceId { get; }
    SupplierInvoiceStatus Status { get; }
}
