/*
 * Wraps one Business Central customer payment as an imported invoice payment. Document number,
 * sum, payment date and Guid are passed through from the payment, and the company is taken from
 * the config.
 */
using ZalsaLio.Core.Services.ImportedInvoicePayment;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.InvoicePayments
{
    internal class ImportInvoicePaymentsModel : IImportedInvoicePaymentModel
    {
        private readonly ImportInvoicePaymentsConfig _config;
        private readonly CustomerPayment _customerPayment;

        public ImportInvoicePaymentsModel(
            ImportInvoicePaymentsConfig config,
            CustomerPayment customerPayment)
        {
            _config = config;
            _customerPayment = customerPayment;
        }

        /// <summary>
        /// CompanyId is read on each access and throws NullReferenceException if the config has no
        /// Company.
        /// </summary>
        public int? Company => _config.CompanyId;
        public int? DocumentNo => _customerPayment.DocumentNo;
        public decimal? Sum => _customerPayment.Sum;
        public DateTime? PaymentDate => _customerPayment.PaymentDate;
        /// <summary>
        /// NoDelete is fixed at 0 here, while RowNum and Reference are always null.
        /// </summary>
        public int? NoDelete => 0;
        public int? RowNum => null;
        public int? Reference => null;
        public Guid? Guid => _customerPayment.Guid;
        private static int ParseToInt(string input)
        {
            if (!input.Any(char.IsDigit))
                return 0;
            return int.Parse(Regex.Match(input, @"\d+").Value);
        }
    }
}
