/*
 * Builds one imported-payment record from a payment line and its parent payment. The line supplies
 * the document number, amount paid and date, the parent supplies the reference, and the company
 * comes from the config.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoicePayments
{
    internal class ImportCustomerInvoicePaymentsModel : IImportedInvoicePaymentModel
    {
        private readonly ImportCustomerInvoicePaymentsConfig _config;
        private readonly CustomerInvoicePayment _customerInvoicePayment;
        private readonly CustomerInvoicePaymentLine _customerInvoicePaymentLine;

        public ImportCustomerInvoicePaymentsModel(ImportCustomerInvoicePaymentsConfig config, CustomerInvoicePayment customerInvoicePayment, CustomerInvoicePaymentLine customerInvoicePaymentLine)
        {
            _config = config;
            _customerInvoicePayment = customerInvoicePayment;
            _customerInvoicePaymentLine = customerInvoicePaymentLine;
        }

        public int? Company => _config.CompanyId;

        /// <summary>
        /// refNbr is parsed as an integer, and text that does not parse gives 0 instead of null.
        /// For example, "000123" gives 123 and "A-12" gives 0.
        /// </summary>
        public int? DocumentNo => int.TryParse(_customerInvoicePaymentLine.refNbr, out var result) ? result : 0;

        public decimal? Sum => _customerInvoicePaymentLine.amountPaid;

        public DateTime? PaymentDate => _customerInvoicePaymentLine.date;

        public int? NoDelete => null;

        public int? RowNum => null;

        /// <summary>
        /// Parsed the same way as DocumentNo but from the parent payment's refNbr, so every line of
        /// one payment gets the same Reference.
        /// </summary>
        public int? Reference => int.TryParse(_customerInvoicePayment.refNbr, out var result) ? result : 0;

        public Guid? Guid => null;
    }
}
