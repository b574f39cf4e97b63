/*
 * Presents one project's share of a Visma.net customer invoice as an imported-invoice record. The
 * company comes from config, the project levels from the parsed segments, the header fields from
 * the invoice, and the sum from the lines grouped under that project.
 */
using System;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    internal class ImportCustomerInvoiceLinesModel : IImportedInvoiceModel
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly CustomerInvoice _customerInvoice;
        private readonly IProjectSegments _projectSegments;

        private readonly string _projectNumber;
        private readonly decimal _sum;

        public ImportCustomerInvoiceLinesModel(ImportCustomerInvoicesConfig config, CustomerInvoice customerInvoice, IProjectSegments projectSegments, string projectNumber,
            decimal sum)
        {
            _config = config;
            _customerInvoice = customerInvoice;
            _projectSegments = projectSegments;
            _projectNumber = projectNumber;
            _sum = sum;
        }

        public int? CompanyId => _config.CompanyId;
        public int? Project0 => _projectSegments.Project0;
        public int? Project1 => _projectSegments.Project1;
        public int? Project2 => _projectSegments.Project2;
        public string Project => _projectNumber;
        /// <summary>
        /// A reference that is not a whole number becomes 0, so "10045" gives 10045 while "A-17"
        /// gives 0.
        /// </summary>
        public int? DocumentNo => int.TryParse(_customerInvoice.referenceNumber, out var intValue) ? intValue : 0;
        public DateTime? InvoiceDate => _customerInvoice.documentDate;
        public string CustomerName => _customerInvoice.customer.Name;
        public string InvoiceType => "F";
        /// <summary>
        /// The group's sum is stored as its absolute value, so -250.00 becomes 250.00. Total and
        /// InvoiceTotal below carry the whole invoice amount, not this group's.
        /// </summary>
        public decimal? Sum => EnsurePositive(_sum);
        public int? NoDelete => null;
        public DateTime? Paid => null;
        public decimal? Total => _customerInvoice.Amount;
        public decimal? InvoiceTotal => _customerInvoice.Amount;
        public string DueDate => _customerInvoice.documentDueDate.ToString();
        public int? Canceled => null;
        public Guid? Guid => null;

        private static decimal EnsurePositive(decimal value) => value < 0M ? -value : value;
    }
}
