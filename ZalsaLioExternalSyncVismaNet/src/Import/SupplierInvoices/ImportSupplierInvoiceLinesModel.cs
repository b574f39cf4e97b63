/*
 * Represents one imported supplier invoice row per project, combining invoice header fields, one
 * line's cost and that line's parsed project segments. ImportSupplierInvoices keeps the first
 * model of each project group and sets ActualSum to the group total before import, so Sum relies
 * on that setter.
 */
using System;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoices;

class ImportSupplierInvoiceLinesModel : IImportedSupplierInvoiceModel
{
    private readonly ImportSupplierInvoicesConfig _config;
    private readonly SupplierInvoice _supplierInvoice;
    private readonly SupplierInvoiceLine _supplierInvoiceLine;
    private readonly IProjectSegments _projectSegments;
    public ImportSupplierInvoiceLinesModel(ImportSupplierInvoicesConfig config, SupplierInvoice supplierInvoice, SupplierInvoiceLine supplierInvoiceLine,IProjectSegments projectSegments)
    {
        _config = config;
        _supplierInvoice = supplierInvoice;
        _supplierInvoiceLine = supplierInvoiceLine;
        _projectSegments = projectSegments;
    }

    public int? CompanyId => _config.CompanyId;

    public int? Project0 => _projectSegments.Project0;

    public int? Project1 => _projectSegments.Project1;

    public int? Project2 => _projectSegments.Project2;

    public int? DocumentNo => Int32.TryParse(_supplierInvoice.referenceNumber, out var docNo) ? docNo : 0;

    public DateTime? InvoiceDate => _supplierInvoice.OriginalInvoiceDate;

    public string? SupplierName => _supplierInvoice.Supplier.Name;

    public string? SupplierInvoiceType => SetInvoiceType(_supplierInvoice.DocumentType);

    public decimal InvoiceLineCost => _supplierInvoiceLine.Cost;

    /// <summary>
    /// Stays null until ImportSupplierInvoices assigns the summed line cost of the project group.
    /// </summary>
    public decimal? ActualSum {get;set;}

    /// <summary>
    /// Debit adjustments are stored negated, so an ActualSum of 150 gives -150; every other
    /// document type keeps its sign.
    /// </summary>
    public decimal? Sum => _supplierInvoice.DocumentType=="DebitAdj"?-ActualSum:ActualSum;

    public string? SupplierInvoiceNo => _supplierInvoice.supplierReference;

    public int? NoDelete => null;

    public string? Paid => _supplierInvoice.payDate.ToString(); 

    /// <summary>
    /// Total and InvoiceTotal both carry the whole invoice's detail total, repeated on every
    /// project row.
    /// </summary>
    public decimal? Total => _supplierInvoice.DetailTotal;

    public decimal? InvoiceTotal => _supplierInvoice.DetailTotal; 

    /// <summary>
    /// Concatenates the three segments without separators; ImportSupplierInvoices groups lines by
    /// this string, and a null segment contributes an empty string.
    /// </summary>
    public string? Project => $"{_projectSegments.Project0}{_projectSegments.Project1}{_projectSegments.Project2}";

    public Guid? Guid => null;

    /// <summary>
    /// Types other than the two listed become an empty string.
    /// </summary>
    private static string SetInvoiceType(string type)
    {
        switch(type)
        {
            case "DebitAdj":
                return "K";
            case "Invoice":
                return "F";
            default:
                return "";
        }
    }
}
