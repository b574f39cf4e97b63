/*
 * Declares the supplier invoice service and its models. A full invoice model goes to Add. Get,
 * GetBlob and GetAttachment take an int id and return a short summary, raw bytes, or a file name
 * with bytes. Status and document-number updates each take a two-member model keyed by that same
 * int id. The add model is identified by a Guid Id rather than an int, so these contracts do not
 * connect the two identifiers.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.Services.SupplierInvoice;

public interface ISupplierInvoiceAttachmentModelResponse
{
    string InvoiceNumber { get; }
    string SupplierName { get; }
    string FileName { get; }
    byte[] Blob { get; }
}

/// <summary>
/// Most fields are nullable, but Lock, Modified, Id and the Status0 to Status90 timestamps are not.
/// For those fields an implementation cannot tell an unset value from the type's default.
/// </summary>
public interface ISupplierInvoiceModel
{
    int? FileSize { get; }
    string FileName { get; }
    string OcrData { get; }
    int? DocumentNo { get; }
    int? Company { get; }
    /// <summary>
    /// Status is a nullable SupplierInvoiceStatus here, whereas
    /// ISupplierInvoiceModelResponse.Status is int?. A status read back is therefore a raw number
    /// that must be cast before comparing it with the enum.
    /// </summary>
    SupplierInvoiceStatus? Status { get; }
    string InvoiceType { get; }
    string InvoiceNumber { get; }
    string OrganisationNumber { get; }
    string ProfitCentre { get; }
    int? ConstructionVat { get; }
    decimal? Total { get; }
    decimal? CargoFee { get; }
    decimal? VatAmount { get; }
    string CurrencyCode { get; }
    decimal? AutoCurrencyRate { get; }
    decimal? CurrencyRate { get; }
    string Notes { get; }
    string CreditNumber { get; }
    int? IignoreCheckInvnr { get; }
    DateTime Lock { get; }
    /// <summary>
    /// InvoiceDate, DueDate, DeliveryDate and their Auto-prefixed counterparts are strings rather
    /// than DateTime, so parsing and format checks fall to consumers.
    /// </summary>
    string InvoiceDate { get; }
    string DueDate { get; }
    int? Exported { get; }
    DateTime? Created { get; }
    DateTime Modified { get; }
    int? LockSalesman { get; }
    int? LockSessionid { get; }
    string ExportError { get; }
    /// <summary>
    /// Many Auto-prefixed fields share their stem and type with a manual field declared above, such
    /// as invoice number, total, VAT amount and dates. Each of those items can therefore hold two
    /// separate values.
    /// </summary>
    string AutoTypeOfInvoice { get; }
    string AutoSupplierNumber { get; }
    string AutoSupplierName { get; }
    string AutoCustomerNumber { get; }
    string AutoInvoiceNumber { get; }
    string AutoOrganisationNumber { get; }
    string AutoProfitCentre { get; }
    string AutoProject { get; }
    int? AutoConstructionVat { get; }
    decimal? AutoTotal { get; }
    decimal? AutoCargoFee { get; }
    decimal? AutoVatAmount { get; }
    string AutoCurrencyCode { get; }
    string AutoInvoiceDate { get; }
    string AutoDueDate { get; }
    string AutoCreditNumber { get; }
    int? LineTemplate { get; }
    int? ProcessedForTraining { get; }
    /// <summary>
    /// Six Old-suffixed fields follow, with types matching the corresponding Auto fields.
    /// </summary>
    string AutoInvoiceNumberOld { get; }
    decimal? AutoTotalOld { get; }
    decimal? AutoVatAmountOld { get; }
    string AutoInvoiceDateOld { get; }
    string AautoDueDateOld { get; }
    string AutoOrganisationNumberOld { get; }
    int? ExcludeForTraining { get; }
    string ProposedAccounts { get; }
    string ProposedAttesters { get; }
    string Hash { get; }
    int? AutomaticSuggestions { get; }
    int? Email { get; }
    int? FraudScore { get; }
    string AutoBgiro { get; }
    string AutoPgiro { get; }
    string AutoOrgnr { get; }
    string Qrdata { get; }
    string Qrfields { get; }
    int? Nextattester { get; }
    /// <summary>
    /// Id is a Guid, while every service method that targets an invoice takes an int
    /// supplierInvoiceId.
    /// </summary>
    Guid Id { get; }
    string Comments { get; }
    string Devoitdata { get; }
    int? Verifystatus { get; }
    int? Deleted { get; }
    string DeliveryDate { get; }
    /// <summary>
    /// Status0 to Status10 plus Status90 make twelve non-nullable DateTime values. Nothing lies
    /// between 10 and 90, so index-based access must treat 90 separately.
    /// </summary>
    DateTime Status0 { get; }
    DateTime Status1 { get; }
    DateTime Status2 { get; }
    DateTime Status3 { get; }
    DateTime Status4 { get; }
    DateTime Status5 { get; }
    DateTime Status6 { get; }
    DateTime Status7 { get; }
    DateTime Status8 { get; }
    DateTime Status9 { get; }
    DateTime Status10 { get; }
    DateTime Status90 { get; }
    int? EdiNoteExclude { get; }
    /// <summary>
    /// PdfDocument and XmlDocument are IEnumerable&lt;byte&gt; while GetBlob returns byte[]. An
    /// enumerable may be lazy, so materialize it once, for example with ToArray, before reading it
    /// more than once.
    /// </summary>
    IEnumerable<byte> PdfDocument { get; }
    IEnumerable<byte> XmlDocument { get; }
    int? EInvoice { get; }
    IReferenceSegments ReferenceSegments { get; }
}

public interface ISupplierInvoiceModelResponse
{
    string InvoiceNumber { get; }
    string SupplierName { get; }
    int? DocumentNo { get; }
    int? Status { get; }
}

public interface ISupplierInvoiceService
{
    void UpdateStatus(IUpdateStatusModel updateStatus);
    void UpdateDocumentNumber(IUpdateDocumentNumberModel updateDocumentNumber);
    void Add(ISupplierInvoiceModel model);
    ISupplierInvoiceModelResponse Get(int supplierInvoiceId);
    byte[] GetBlob(int supplierInvoiceId);
    void SetExportError(int id, string message);
    /// <summary>
    /// Takes an invoice id and a decimal rate and returns nothing, so the resulting local sum can
    /// only be seen by reading the invoice again.
    /// </summary>
    void SetLocalSum(int supplierInvoiceId, decimal rate);
    ISupplierInvoiceAttachmentModelResponse GetAttachment(int supplierInvoiceId);
    /// <summary>
    /// Takes no arguments, so which invoices it covers is decided entirely by the implementation.
    /// </summary>
    void CreateExistingSupplierInvoiceArticleLines();
}

/// <summary>
/// The PreInvoice namespace declares an interface of the same name with InvoiceId instead of
/// SupplierInvoiceId. They are separate types.
/// </summary>
public interface IUpdateDocumentNumberModel
{
    int SupplierInvoiceId { get; }
    int DocumentNumber { get; }
}

/// <summary>
/// The Workorder namespace also declares an IUpdateStatusModel, with Id and WorkorderStatus, as a
/// separate type.
/// </summary>
public interface IUpdateStatusModel
{
    int SupplierInvoiceId { get; }
    SupplierInvoiceStatus Status { get; }
}
