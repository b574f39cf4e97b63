/*
 * Adapts one voucher row, its voucher, the matched invoice and the config into the model the
 * payment import service reads. Each property is computed when read from those objects.
 */
using System;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using ZalsaLio.Core.Services.ImportedInvoicePayment;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.InvoicePayments;

public class ImportInvoicePaymentModel : IImportedInvoicePaymentModel
{
    private readonly Voucher _voucher;
    private readonly VoucherRow _voucherRow;
    private readonly int _row;
    private readonly ImportInvoicePaymentConfig _config;
    private readonly CustomerInvoice _invoice;

    public ImportInvoicePaymentModel(Voucher voucher, VoucherRow voucherRow, int row,
        ImportInvoicePaymentConfig config, CustomerInvoice invoice)
    {
        _voucher = voucher;
        _voucherRow = voucherRow;
        _row = row;
        _config = config;
        _invoice = invoice;
    }

    public int? Company => _config.CompanyId;
    /// <summary>
    /// The payment is tied to the Visma invoice number, not to the voucher.
    /// </summary>
    public int? DocumentNo => _invoice.InvoiceNumber;
    /// <summary>
    /// The amount is built from the row's credit and debit amounts by HelperMethods.GetSum.
    /// </summary>
    public decimal? Sum => HelperMethods.GetSum(_voucherRow.CreditAmount, _voucherRow.DebitAmount);
    public DateTime? PaymentDate => _voucher.VoucherDate;
    public int? NoDelete => null;
    /// <summary>
    /// The 1-based position among the voucher's imported rows, supplied by the caller.
    /// </summary>
    public int? RowNum => _row;
    /// <summary>
    /// Every row of the same voucher shares this value, which is taken from the hash code of the
    /// voucher id.
    /// </summary>
    public int? Reference => _voucher.Id.GetHashCode();
    public Guid? Guid => null;
}
