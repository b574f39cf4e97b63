/*
 * Maps one vendor payment from the remote API onto the imported-payment model, taking the company
 * from the config and the other values from the payment, with several fields fixed at null.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedSupplierInvoicePayment;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoicePayments
{
    internal class ImportSupplierInvoicePaymentsModel : IImportedSupplierInvoicePaymentModel
    {
        private readonly ImportSupplierInvoicePaymentsConfig _config;
        private readonly SupplierInvoicePayment _invoicePayment;

        public ImportSupplierInvoicePaymentsModel(ImportSupplierInvoicePaymentsConfig config, SupplierInvoicePayment invoicePayment)
        {
            _config = config;
            _invoicePayment = invoicePayment;
        }

        public int? Company => _config.CompanyId;
        /// <summary>
        /// DocumentNo is parsed on each read, so a malformed document number surfaces when the
        /// service reads it, not at construction.
        /// </summary>
        public int? DocumentNo => ParseToInt(_invoicePayment.DocumentNo);
        public decimal? Sum => _invoicePayment.Sum;
        public DateTime? PaymentDate => _invoicePayment.PaymentDate;
        public int? NoDelete => null;
        /// <summary>
        /// RowNum carries the payment's ledger entry number.
        /// </summary>
        public int? RowNum => _invoicePayment.EntryNumber;
        public string SubType => null;
        public int? Reference => null;
        public Guid? Guid => _invoicePayment.Guid;
        /// <summary>
        /// Takes the first run of digits: "10234" and "PAY-10234" both give 10234. A string with
        /// no digit, including an empty string, gives 0. Null and numbers beyond int range make
        /// int.Parse throw.
        /// </summary>
        private static int ParseToInt(string input)
        {
            // Checking for a digit first keeps int.Parse from receiving the empty Value of a
            // failed match.
            if (!input.Any(char.IsDigit))
                return 0;

            var value = Regex.Match(input, @"\d+").Value;
            return int.Parse(value);
        }
    }
}
