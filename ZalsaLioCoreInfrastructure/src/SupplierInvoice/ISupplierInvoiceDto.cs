/*
 * Describes a full supplier invoice passed to ISupplierInvoiceRepository.Add. Values sit in
 * parallel groups: entered fields such as SupplierName or Total, Auto-prefixed counterparts, and a
 * few Old-suffixed copies of Auto values. Most scalars are nullable. The DateTime timestamps and
 * the Guid Id are value types, so they always carry a value, default(DateTime) or Guid.Empty if
 * never set.
 */
using System;
using System.Collections.Generic;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.SupplierInvoice;

public interface ISupplierInvoiceDto
{
    int? FileSize { get; }
    string FileName { get; }
    string OcrData { get; }
    int? DocumentNo { get; }
    int? Company { get; }
    /// <summary>
    /// Status uses the SupplierInvoiceStatus enum here, while ISupplierInvoiceDtoResult exposes
    /// Status as int?.
    /// </summary>
    SupplierInvoiceStatus? Status { get; }
    string InvoiceType { get; }
    string SupplierNumber { get; }
    string SupplierName { get; }
    string InvoiceNumber { get; }
    string OrganisationNumber  { get; }
    string ProfitCentre { get; }
    int? ConstructionVat { get; }
    /// <summary>
    /// Amounts and rates use decimal?, so they keep exact decimal places and may be null.
    /// </summary>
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
    int? Project0 { get; }
    int? Project1 { get; }
    int? Project2 { get; }
    /// <summary>
    /// InvoiceDate and DueDate are strings, not DateTime, so this contract imposes no date format.
    /// </summary>
    string InvoiceDate { get; }
    string DueDate { get; }
    int? Exported { get; }
    DateTime Created { get; }
    DateTime Modified { get; }
    int? LockSalesman { get; }
    int? LockSessionid { get; }
    string ExportError { get; }
    
    /// <summary>
    /// Auto-prefixed members mirror many entered fields. AutoProject is a single string, while the
    /// entered Project0 to Project2 are int?.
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
    /// The Old-suffixed members hold second copies of some Auto values, each using the same type as
    /// its counterpart.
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
    /// Id is a Guid, while ISupplierInvoiceRepository methods such as Get and SetExportError take
    /// an int id.
    /// </summary>
    Guid Id { get; }
    string Comments { get; }
    string Devoitdata { get; }
    int? Verifystatus { get; }
    int? Deleted { get; }
    string DeliveryDate { get; }
    int? Workorder { get; }
    /// <summary>
    /// Status0 to Status10 and Status90 are non-nullable DateTime values, one per numbered slot.
    /// Numbers 11 to 89 have no member.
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
    /// The PDF and XML payloads are IEnumerable&lt;byte&gt;, unlike the byte[] Blob in
    /// ISupplierInvoiceAttachmentDtoResult.
    /// </summary>
    IEnumerable<byte> PdfDocument { get; }
    IEnumerable<byte> XmlDocument { get; }
    int? EInvoice { get; }
}
