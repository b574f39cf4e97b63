/*
 * Adapts one sales invoice and one grouped ledger entry to the imported-invoice model. Identity,
 * dates and totals come from the invoice. Project fields and the per-project amount come from the
 * entry, and project numbers from the parsed segments. Several fields are fixed at null.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.CustomerInvoices
{
    internal class ImportCustomerInvoicesModel : IImportedInvoiceModel
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly SalesInvoice _invoice;
        private readonly Verification _verification;
        private readonly IProjectSegments _projectSegments;

        public ImportCustomerInvoicesModel(ImportCustomerInvoicesConfig config, SalesInvoice invoice, Verification verification, IProjectSegments projectSegments)
        {
            _config = config;
            _invoice = invoice;
            _verification = verification;
            _projectSegments = projectSegments;
        }

        /// <summary>
        /// Reading CompanyId throws through the config when the stored company is null.
        /// </summary>
        public int? CompanyId => _config.CompanyId;
        public int? Project0 => _projectSegments.Project0;
        public int? Project1 => _projectSegments.Project1;
        public int? Project2 => _projectSegments.Project2;
        public string Project => _verification.Project;
        /// <summary>
        /// DocumentNo is parsed on every read, so a malformed number surfaces when the service
        /// reads it. A null document number throws.
        /// </summary>
        public int? DocumentNo => ParseToInt(_invoice.DocumentNumber);
        public DateTime? InvoiceDate => _invoice.InvoiceDate;
        public string CustomerName => _invoice.CustomerName;
        /// <summary>
        /// The type follows the sign of the invoice total, not the invoice's own type string: -250
        /// gives "K", while 0 and 310 give "F".
        /// </summary>
        public string InvoiceType => SetInvoiceType(_invoice.Total);
        /// <summary>
        /// Sum is the negated per-project total set by the import job, while Total and InvoiceTotal
        /// both carry the whole invoice total.
        /// </summary>
        public decimal? Sum => _verification.Sum;
        public int? NoDelete => null;
        public DateTime? Paid => null;
        public decimal? Total => _invoice.Total;
        public decimal? InvoiceTotal => _invoice.Total;
        public string DueDate => _invoice.DueDate;
        public int? Canceled => null;
        /// <summary>
        /// Guid comes from the first entry of the project group, so each project row has a
        /// different id from its siblings.
        /// </summary>
        public Guid? Guid => _verification.Guid;

        private static string SetInvoiceType(decimal sum) => Math.Sign(sum) is -1 ? "K" : "F";

        /// <summary>
        /// The first run of digits parses: "10234" and "SI-10234" both give 10234, like
        /// ImportPdfModel, which strips letters first. Input without digits, including empty input, gives 0.
        /// </summary>
        private static int ParseToInt(string input)
        {
            // Checking for a digit first keeps int.Parse from receiving the empty Value of a
            // failed match, which would throw.
            if (!input.Any(char.IsDigit))
                return 0;

            var value = Regex.Match(input, @"\d+").Value;
            // A run of digits beyond int range, such as "99999999999", makes int.Parse throw
            // OverflowException.
            return int.Parse(value);
        }
    }
}
