/*
 * Presents one supplier invoice payment to the payment service and is built in one of two ways.
 * The row constructor covers a local currency payment taken from one voucher row. The sum
 * constructor covers a foreign currency payment whose amount was computed in advance and has no
 * row. DocumentNo comes from the invoice date and voucher number through HelperMethods. The
 * payment date and Reference come from the voucher.
 */
using System;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.SupplierInvoicePayments
{
    public class ImportSupplierInvoicePaymentModel : IImportedSupplierInvoicePaymentModel
    {

        private readonly Voucher _voucher;
        private readonly VoucherRow _voucherRow;
        private readonly int _row;
        private readonly ImportSupplierInvoicePaymentConfig _config;
        private readonly SupplierInvoice _invoice;
        private readonly decimal? _sum;

        public int? Company => _config.CompanyId;
        public int? DocumentNo => HelperMethods.GetCorrectDocumentNo(_invoice.InvoiceDate.ToNullableDateTime(), _invoice.VoucherNumber);
        /// <summary>
        /// In the sum constructor _voucherRow stays null but _sum is set, so the row is never read.
        /// In the row constructor _sum is null and the row's amounts decide.
        /// </summary>
        public decimal? Sum => _sum ?? GetSum(_voucherRow.CreditAmount, _voucherRow.DebitAmount);
        public DateTime? PaymentDate => _voucher.VoucherDate;
        public int? NoDelete => null;
        public int? RowNum => _row;
        public string SubType => null;
        /// <summary>
        /// Uses the hash code of the voucher's Id, so every row of one voucher has the same
        /// Reference.
        /// </summary>
        public int? Reference => _voucher.Id.GetHashCode();
        public Guid? Guid => null;

        /// <summary>
        /// One payment row of a Spiris voucher.
        /// </summary>
        public ImportSupplierInvoicePaymentModel(Voucher voucher, VoucherRow voucherRow, int row, ImportSupplierInvoicePaymentConfig config, SupplierInvoice invoice)
        {
            _voucher = voucher;
            _voucherRow = voucherRow;
            _row = row;
            _config = config;
            _invoice = invoice;
        }

        /// <summary>
        /// The clearing of a foreign currency invoice in the invoice currency.
        /// </summary>
        public ImportSupplierInvoicePaymentModel(Voucher voucher, decimal sum, int row, ImportSupplierInvoicePaymentConfig config, SupplierInvoice invoice)
        {
            _voucher = voucher;
            _sum = sum;
            _row = row;
            _config = config;
            _invoice = invoice;
        }

        /// <summary>
        /// Uses the debit only when the credit is exactly 0. Otherwise it returns the credit, even
        /// when that is null. For example, credit 0 and debit 250 give 250, and credit 250 and
        /// debit 0 give 250.
        /// </summary>
        public decimal? GetSum(decimal? creditAmount, decimal? debitAmount)
        {
            return creditAmount == 0 ? debitAmount : creditAmount;
        }
    }
}
