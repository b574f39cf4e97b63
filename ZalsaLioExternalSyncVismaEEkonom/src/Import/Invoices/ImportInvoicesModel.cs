/*
 * Maps one invoice row, together with its invoice, project, parsed project segments and config,
 * onto the imported invoice model. Amounts, dates and the customer come from the invoice header,
 * so every row of the same invoice carries the same totals.
 */
using System;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Invoices;

public class ImportInvoicesModel : IImportedInvoiceModel
{
    private readonly CustomerInvoice _invoice;
    private readonly CustomerInvoiceRow _row;
    private readonly IProjectSegments? _segments;
    private readonly Project _project;
    private readonly ImportInvoicesConfig _config;

    public ImportInvoicesModel(CustomerInvoice invoice, CustomerInvoiceRow row, IProjectSegments? segments,
        Project project, ImportInvoicesConfig config)
    {
        _invoice = invoice;
        _row = row;
        _segments = segments;
        _project = project;
        _config = config;
    }

    /// <summary>
    /// Segments may be null, and then all three project levels are null.
    /// </summary>
    public int? Project0 => _segments?.Project0;
    public int? Project1 => _segments?.Project1;
    public int? Project2 => _segments?.Project2;
    public string Project => _project.Number;
    public int? DocumentNo => _invoice.InvoiceNumber;
    public int? CompanyId => _config.CompanyId;
    /// <summary>
    /// The invoice date arrives as a string and is converted by the ToNullableDateTime extension.
    /// </summary>
    public DateTime? InvoiceDate => _invoice.InvoiceDate.ToNullableDateTime();
    public string? CustomerName => _invoice.InvoiceCustomerName;

    public string InvoiceType
    {
        get
        {
            // Only an explicit true marks a credit invoice ("K"); false or null gives "F".
            if (_invoice.IsCreditInvoice == true)
            {
                return "K";
            }

            return "F";
        }
    }

    public decimal? Sum
    {
        get
        {
            // Gives the net amount without VAT: a total of 1250 with VAT of 250 gives 1000. It is
            // null when either figure is missing.
            if (_invoice.TotalAmount == null || _invoice.TotalVatAmount == null)
            {
                return null;
            }

            return _invoice.TotalAmount.GetValueOrDefault() - _invoice.TotalVatAmount.GetValueOrDefault();
        }
    }

    public int? NoDelete => null;
    public DateTime? Paid => null;
    /// <summary>
    /// Total and InvoiceTotal both carry the gross amount including VAT.
    /// </summary>
    public decimal? Total => _invoice.TotalAmount;
    public decimal? InvoiceTotal => _invoice.TotalAmount;
    public string? DueDate => _invoice.DueDate;
    public int? Canceled => null;
    /// <summary>
    /// Guid.Parse throws FormatException when the invoice id is not a GUID, which fails that row's
    /// import.
    /// </summary>
    public Guid? Guid => System.Guid.Parse(_invoice.Id);
}
