/*
 * Wraps one payment of a supplier invoice, with its 1-based position among that invoice's
 * payments, into the model the payment import service reads.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.SupplierInvoicePayments;

public class ImportSupplierInvoicePaymentModel : IImportedSupplierInvoicePaymentModel
{
    private readonly string _paymentDate;
    private readonly decimal _amountInLocalCurrency;
    private readonly int _rowNum;
    private readonly ImportSupplierInvoicePaymentsConfig _config;
    private readonly SupplierInvoiceResponse _supplierInvoice;

    public ImportSupplierInvoicePaymentModel(
        string paymentDate,
        decimal amountInLocalCurrency,
        int rowNum,
        ImportSupplierInvoicePaymentsConfig config,
        SupplierInvoiceResponse supplierInvoice)
    {
        _paymentDate = paymentDate;
        _amountInLocalCurrency = amountInLocalCurrency;
        _rowNum = rowNum;
        _config = config;
        _supplierInvoice = supplierInvoice;
    }

    /// <summary>
    /// int.MinValue when the config has no company.
    /// </summary>
    public int? Company => _config.CompanyId;
    /// <summary>
    /// Every payment of one invoice shares this number, so RowNum is what tells them apart.
    /// </summary>
    public int? DocumentNo => _supplierInvoice.ConsecutiveNumber;
    public decimal? Sum => _amountInLocalCurrency;
    /// <summary>
    /// The payment date arrives as text and is parsed on every read.
    /// </summary>
    public DateTime? PaymentDate => _paymentDate.ToNullableDateTime();
    public int? NoDelete => default(int?);
    public int? RowNum => _rowNum;
    public string SubType => null;
    /// <summary>
    /// The invoice number is text and is converted with ToNullableInt.
    /// </summary>
    public int? Reference => _supplierInvoice.InvoiceNumber.ToNullableInt();
    public Guid? Guid => default(Guid?);
}
