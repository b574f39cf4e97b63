/*
 * Maps one supplier payment line to the imported-payment shape. It reads the line's fields on each
 * property access and fills the remaining fields with null.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
namespace ZalsaLio.ExternalSync.VismaNet.Import.SupplierInvoicePayments;

internal class ImportSupplierInvoicePaymentsModel : IImportedSupplierInvoicePaymentModel
{
    private readonly ImportSupplierInvoicePaymentsConfig _config;
    private readonly ApiClient.Import.SupplierInvoicePaymentLine _supplierInvoicePaymentLine;

    public ImportSupplierInvoicePaymentsModel(ImportSupplierInvoicePaymentsConfig config, ApiClient.Import.SupplierInvoicePaymentLine supplierInvoicePaymentLine)
    {
        _config = config;
        _supplierInvoicePaymentLine = supplierInvoicePaymentLine;   
    }

    public int? Company => _config.CompanyId;

    /// <summary>
    /// A null or non-numeric reference number becomes 0 instead of failing: "10045" gives 10045,
    /// but "A-17" gives 0.
    /// </summary>
    public int? DocumentNo => Int32.TryParse(_supplierInvoicePaymentLine.invoiceRefNbr, out var result) ? result : 0;

    public decimal? Sum => _supplierInvoicePaymentLine.amountPaid;

    public DateTime? PaymentDate => _supplierInvoicePaymentLine.date;

    public int? NoDelete => null;

    /// <summary>
    /// RowNum is parsed from the batch number with the same fallback, so a batch number that is not
    /// an integer yields 0.
    /// </summary>
    public int? RowNum => Int32.TryParse(_supplierInvoicePaymentLine.batchNumber, out var result) ? result : 0;

    public string? SubType => null;

    public int? Reference => null;

    public Guid? Guid => null;
}
