/*
 * Maps one journal transaction line, together with its parent transaction, to the imported voucher
 * model. Customer and supplier invoice lines are recognised by module and transaction type and get
 * a type letter, a parsed document number and a reference type, while every other line is MANUAL.
 * Project and dimension values are read from the line's subaccount segments using the segment ids
 * in the config.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using Verification = ZalsaLio.ExternalSync.VismaNet.ApiClient.Import.Verification;

namespace ZalsaLio.ExternalSync.VismaNet.Import.Verifications;

public class ImportVerificationsModel : IImportedVoucherModel
{
    public int? Company => _config.CompanyId;
    public int? DocumentNumber => ConvertDocumentNumber(_line);
    public string Type => ConvertType(_line);
    public string Date => _verification.TransactionDate.ToString("yyyy-MM-dd");
    public string Info => _line.description;
    /// <summary>
    /// Sum is the debit when that is non-zero and the negated credit otherwise, so debit 0 with
    /// credit 250 gives -250.
    /// </summary>
    public decimal? Sum => _line.DebitAmount != decimal.Zero ? _line.DebitAmount : _line.CreditAmount * -1;
    /// <summary>
    /// Each project property looks up the project segment and parses it on its own; a line without
    /// that segment passes null to the parser.
    /// </summary>
    public int? Project0 => _projectSegmentsParser.Parse(_line.SubAccount.Segments.FirstOrDefault(x => x.segmentId == _config.ProjectSegmentId)?.segmentValue).Project0;
    public int? Project1 => _projectSegmentsParser.Parse(_line.SubAccount.Segments.FirstOrDefault(x => x.segmentId == _config.ProjectSegmentId)?.segmentValue).Project1;
    public int? Project2 => _projectSegmentsParser.Parse(_line.SubAccount.Segments.FirstOrDefault(x => x.segmentId == _config.ProjectSegmentId)?.segmentValue).Project2;
    /// <summary>
    /// The year id is the two characters at index 2 and 3, so Substring throws on a period shorter
    /// than four characters.
    /// </summary>
    public string YearId => _verification.FinancialPeriod.Substring(2, 2);
    /// <summary>
    /// int.Parse throws on a batch number that is not an integer, unlike the TryParse used for
    /// document numbers.
    /// </summary>
    public int? VerificationNumber => int.Parse(_verification.BatchNumber);
    public int? Row => _line.LineNumber;
    public string AccountNumber => _line.AccountNumber;
    public int? Deleted => null;
    public string Project => _line.SubAccount.Segments.FirstOrDefault(x => x.segmentId == _config.ProjectSegmentId)?.segmentValue;
    public string Dim3 => _line.SubAccount.Segments.FirstOrDefault(x => x.segmentId == _config.ProfitCenterSegmentId)?.segmentValue;
    public string Dim4 => null;
    public string Dim5 => null;
    public string Dim6 => null;
    public string Dim7 => null;
    public decimal? Debit => _line.DebitAmountInCurrency;
    public decimal? Credit => _line.CreditAmountInCurrency;
    public string SerialNumber => _verification.BatchNumber;
    public string ReferenceType => ConvertReferenceType(_line);
    public Guid? Guid => null;

    private readonly ImportVerificationsConfig _config;
    private readonly IProjectSegmentsParser _projectSegmentsParser;
    private readonly Verification _verification;
    private readonly JournalTransactionLine _line;

    public ImportVerificationsModel(ImportVerificationsConfig config, IProjectSegmentsParser projectSegmentsParser, Verification verification, JournalTransactionLine line)
    {
        _config = config;
        _projectSegmentsParser = projectSegmentsParser;
        _verification = verification;
        _line = line;
    }

    /// <summary>
    /// Module and transaction type are compared exactly, so letter case matters.
    /// </summary>
    private static bool IsCustomerInvoice(JournalTransactionLine line) => line.module == "ModuleAR" && (line.transactionType == "INV" || line.transactionType == "CRM");
    private static bool IsSupplierInvoice(JournalTransactionLine line) => line.module == "ModuleAP" && (line.transactionType == "INV" || line.transactionType == "ADR");

    private static string ConvertType(JournalTransactionLine line) => IsCustomerInvoice(line) ? "F" : IsSupplierInvoice(line) ? "L" : null;

    /// <summary>
    /// Only invoice lines get a document number, and only when the reference number parses as an
    /// int; every other line gets null.
    /// </summary>
    private static int? ConvertDocumentNumber(JournalTransactionLine line) => (IsCustomerInvoice(line) || IsSupplierInvoice(line)) && int.TryParse(line.referenceNumber, out var result) ? result : null;

    private static string ConvertReferenceType(JournalTransactionLine line) => IsCustomerInvoice(line) ? "INVOICE" : IsSupplierInvoice(line) ? "SUPPLIERINVOICE" : "MANUAL";
}
