/*
 * Presents one supplier invoice, with one of its ledger entries and that entry's parsed project
 * segments, as an imported supplier invoice. Each property reads from the invoice, the ledger
 * entry, the segments or the import config whenever it is asked.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using ZalsaLio.Core.Types.ProjectSegments;
using System;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoices;

public class ImportSupplierInvoiceModel : IImportedSupplierInvoiceModel
{
    private readonly SupplierInvoiceResponse _supplierInvoice;
    private readonly ImportSupplierInvoicesConfig _config;
    private readonly IProjectSegments _projectSegments;
    private readonly LedgerEntryResponse _ledger;

    public ImportSupplierInvoiceModel(
        SupplierInvoiceResponse supplierInvoice, 
        ImportSupplierInvoicesConfig config, 
        IProjectSegments projectSegments,
        LedgerEntryResponse ledger)
    {
        _supplierInvoice = supplierInvoice;
        _config = config;
        _projectSegments = projectSegments;
        _ledger = ledger;
    }

    /// <summary>
    /// The segments may be null, and then all three project parts are null.
    /// </summary>
    public int? Project0 => _projectSegments?.Project0;

    public int? Project1 => _projectSegments?.Project1;

    public int? Project2 => _projectSegments?.Project2;

    public int? DocumentNo => _supplierInvoice.ConsecutiveNumber;
    public int? CompanyId => _config.CompanyId;
    public DateTime? InvoiceDate => _supplierInvoice.InvoiceDate.ToNullableDateTime();

    public string SupplierName => _supplierInvoice.SupplierName;

    /// <summary>
    /// Type follows the sign of the ledger amount: -150 gives "K", while 150, 0 or a null amount
    /// give "F", since comparing null with 0 is false.
    /// </summary>
    public string SupplierInvoiceType => Sum < 0 ? "K" : "F";

    /// <summary>
    /// Sum is the ledger entry's amount; Total and InvoiceTotal both take the invoice amount in
    /// local currency.
    /// </summary>
    public decimal? Sum => _ledger.Amount;

    public string SupplierInvoiceNo => _supplierInvoice.InvoiceNumber;

    public int? NoDelete => null;
    public string Paid => _supplierInvoice.DateOfLatestPayment;

    public decimal? Total => _supplierInvoice.AmountInLocalCurrency;

    public decimal? InvoiceTotal => _supplierInvoice.AmountInLocalCurrency;

    public string Project => _ledger.ProjectId;

    public Guid? Guid => null;
}
