/*
 * Adapts a Briljant invoice to IImportedInvoiceModel. Most properties read through to the wrapped
 * invoice, the parsed project segments or the config each time they are accessed. Only the
 * canceled flag is computed at construction.
 */
using System;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.BriljantAsp.Models;

namespace ZalsaLio.ExternalSync.BriljantAsp.Imports.Invoice;

public class ImportedInvoiceModel : IImportedInvoiceModel
{
    private readonly BriljantAspInvoice _briljantAspInvoice;
    private readonly IProjectSegments _projectSegments;
    private readonly ImportBriljantAspInvoiceConfig _config;

    /// <summary>
    /// The three numeric segments come from the parser's output, while Project below passes on the
    /// raw Briljant string they were parsed from.
    /// </summary>
    public int? Project0 => _projectSegments.Project0;
    public int? Project1 => _projectSegments.Project1;
    public int? Project2 => _projectSegments.Project2;
    public string Project => _briljantAspInvoice.Project;

    public int? DocumentNo => _briljantAspInvoice.DocumentNo;
    public int? CompanyId => _config.CompanyId;
    public DateTime? InvoiceDate => _briljantAspInvoice.InvoiceDate;
    public string CustomerName => _briljantAspInvoice.CustomerName;
    public string InvoiceType => _briljantAspInvoice.InvoiceType;
    public decimal? Sum => _briljantAspInvoice.Sum;
    /// <summary>
    /// The Briljant data does not supply these fields, so they are always null.
    /// </summary>
    public int? NoDelete => null;
    public DateTime? Paid => null;
    public decimal? Total => null;
    public decimal? InvoiceTotal => _briljantAspInvoice.InvoiceTotal;
    public string DueDate => null;
    /// <summary>
    /// Set once in the constructor as 1 for canceled and 0 otherwise.
    /// </summary>
    public int? Canceled { get; }
    public Guid? Guid => null;

    public ImportedInvoiceModel(BriljantAspInvoice briljantAspInvoice, IProjectSegments projectSegments, ImportBriljantAspInvoiceConfig config, bool canceled)
    {
        _briljantAspInvoice = briljantAspInvoice;
        _projectSegments = projectSegments;
        _config = config;
        Canceled = canceled ? 1 : 0;
    }
}
