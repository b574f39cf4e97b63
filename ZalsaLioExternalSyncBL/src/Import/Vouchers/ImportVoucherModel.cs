/*
 * Presents one ledger entry of a journal entry as an imported voucher row. The journal gives the
 * type, date, text, year and verification number, the ledger entry gives the amount, account,
 * project and dimensions, and the caller supplies the row number and parsed project segments.
 */
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.Core.Types.ProjectSegments;
using System;

namespace ZalsaLio.ExternalSync.BL.Import.Vouchers;

public class ImportVoucherModel : IImportedVoucherModel
{
    private readonly ImportVouchersConfig _config;
    
    private readonly JournalResponse _journal;
    private readonly LedgerEntryResponse _ledger;
    private readonly int _line;
    private readonly IProjectSegments _projectSegments;

    public ImportVoucherModel(ImportVouchersConfig config, JournalResponse journal, LedgerEntryResponse ledger, int line, IProjectSegments projectSegments)
    {
        _config = config;
        
        _journal = journal;
        _ledger = ledger;
        _line = line;
        _projectSegments = projectSegments;
    }

    public int? DocumentNumber => _ledger.OriginId;

    /// <summary>
    /// Journal id "K" maps to "F", and any other id, such as "A", passes through unchanged.
    /// </summary>
    public string Type => _journal.JournalId switch
    {
        "K" => "F",
        _ => _journal.JournalId
    };

    public int? Company => _config.CompanyId;
    public string Date => _journal.JournalEntryDate;

    public string Info => _journal.JournalEntryText;

    public decimal? Sum => _ledger.Amount;

    public int? Project0 => _projectSegments?.Project0;

    public int? Project1 => _projectSegments?.Project1;

    public int? Project2 => _projectSegments?.Project2;

    /// <summary>
    /// Takes the two characters from index 2, so "2024" gives "24"; an id shorter than four
    /// characters makes Substring throw.
    /// </summary>
    public string YearId => _journal.FinancialYearId.Substring(2, 2);

    public int? VerificationNumber => _journal.JournalEntryId;

    /// <summary>
    /// The integration numbers rows from 1 within each journal entry.
    /// </summary>
    public int? Row => _line;

    public string AccountNumber => _ledger.AccountId;

    public int? Deleted => null;


    public string Project => _ledger.ProjectId;
    public Guid? Guid => null;
    public string Dim3 => _ledger.CostCenterId;
    public string Dim4 => _ledger.CostBearerId;
    public string Dim5 => null;
    public string Dim6 => null;
    public string Dim7 => null;
    /// <summary>
    /// Joins journal id and entry id without a separator: "A" and 17 give "A17", and a null entry
    /// id leaves only "A".
    /// </summary>
    public string SerialNumber => $"{_journal.JournalId}{_journal.JournalEntryId}";
    public string ReferenceType => null;
    public decimal? Debit => null;


    public decimal? Credit => null;
}
