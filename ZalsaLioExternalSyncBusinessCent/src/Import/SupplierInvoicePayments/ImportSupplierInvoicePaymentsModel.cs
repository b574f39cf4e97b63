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
        public int? DocumentNo => ParseToInt(_invoicePayment.DocumentNo);
        public decimal? Sum => _invoicePayment.Sum;
        public DateTime? PaymentDate => _invoicePayment.PaymentDate;
        /// <summary>
        /// NoDelete, SubType and Reference are always null. RowNum carries the entry number.
        /// </summary>
        public int? NoDelete => null;
        public int? RowNum => _invoicePayment.EntryNumber;
        public string SubType => null;
        public int? Reference => null;
        public Guid? Guid => _invoicePayment.Guid;
        /// <summary>
        /// Accepts only all-digit numbers: "10234" gives 10234 and "PAY-10234" gives 0. An empty
        /// string passes the digit check and makes int.Parse throw, as do null and numbers beyond
        /// int range.
        /// </summary>
        private static int ParseToInt(string input)
        {
            if (!input.All(char.IsDigit))
                return 0;

            var value = Regex.Match(input, @"\d+").Value;
            return int.Parse(value);
        }
    }
}
