/*
 * Carries a single payment row of an invoice fetched from the API into the
 * IImportedInvoicePaymentModel that the payment import service expects. The integration passes in
 * the payment date string, the amount, a 1-based row number and the parent invoice. The model
 * exposes these as given and links the payment to its invoice through the invoice number.
 */
using System;
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.InvoicePayments
{
    public class ImportInvoicePaymentModel : IImportedInvoicePaymentModel
    {
        private readonly string _paymentDate;
        private readonly decimal _amountInLocalCurrency;
        private readonly int _rowNum;
        private readonly ImportInvoicePaymentsConfig _config;
        private readonly InvoiceResponse _customerInvoice;

        public ImportInvoicePaymentModel(
            string paymentDate, 
            decimal amountInLocalCurrency, 
            int rowNum, 
            ImportInvoicePaymentsConfig config,
            InvoiceResponse customerInvoice)
        {
            _paymentDate = paymentDate;
            _amountInLocalCurrency = amountInLocalCurrency;
            _rowNum = rowNum;
            _config = config;
            _customerInvoice = customerInvoice;
        }

        public int? Company => _config.CompanyId;

        public int? DocumentNo => _customerInvoice.InvoiceNumber;

        public decimal? Sum => _amountInLocalCurrency;

        /// <summary>
        /// The date string is parsed on each read through ToNullableDateTime, not once in the
        /// constructor.
        /// </summary>
        public DateTime? PaymentDate => _paymentDate.ToNullableDateTime();

        public int? NoDelete => null;

        public int? RowNum => _rowNum;

        public int? Reference => null;

        public Guid? Guid => null;
    }
}
