/*
 * Carries a downloaded invoice PDF keyed by company and numeric document number, both for storing
 * the file and for checking whether it already exists.
 */
using System.Text.RegularExpressions;
using ZalsaLio.Core.Services.ImportedInvoiceFile;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CustomerInvoices
{
    public class ImportPdfModel : IImportedInvoiceFileModel
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly SalesInvoice _invoice;

        public ImportPdfModel(ImportCustomerInvoicesConfig config, SalesInvoice invoice, byte[] pdf)
        {
            _config = config;
            _invoice = invoice;
            Invoice = pdf;
        }

        public int? CompanyId => _config.CompanyId;
        public int? DocumentNumber => ParseDocumentNumber(_invoice.DocumentNumber);
        public byte[] Invoice { get; }

        /// <summary>
        /// Removes every non-digit and parses what is left, so "SI-10234" gives 10234 but "A1-B2"
        /// gives 12. When nothing is left or the value overflows, TryParse leaves 0.
        /// </summary>
        private int ParseDocumentNumber(string documentNumber)
        {
            var reg = new Regex("[^\\d]");
            int.TryParse(reg.Replace(documentNumber, ""), out var number);
            return number;
        }
    }
}
