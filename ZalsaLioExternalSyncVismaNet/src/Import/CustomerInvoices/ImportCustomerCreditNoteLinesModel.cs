/*
 * Adapts one Visma.net customer credit note into the imported-invoice model, together with project
 * segments, a project number and a line sum that the caller supplies. Every property reads from
 * the stored objects at the moment it is read. Nothing is validated when the model is constructed.
 * The model marks the note with invoice type "K" and forces its sum to be non-positive. Paid date,
 * cancellation, NoDelete and Guid stay null.
 */
using System;
using System.Globalization;
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.CustomerInvoices
{
    internal class ImportCustomerCreditNoteLinesModel : IImportedInvoiceModel
    {
        private readonly ImportCustomerInvoicesConfig _config;
        private readonly CustomerCreditNote _customerInvoice;
        private readonly IProjectSegments _projectSegments;
        private readonly string _projectNumber;
        private readonly decimal _sum;

        public ImportCustomerCreditNoteLinesModel(ImportCustomerInvoicesConfig config, CustomerCreditNote customerInvoice, IProjectSegments projectSegments, string projectNumber, decimal sum)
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
        /// A reference number that is not a plain integer, or is null, yields 0 rather than null.
        /// </summary>
        public int? DocumentNo => int.TryParse(_customerInvoice.referenceNumber, out var number) ? number : 0;
        public DateTime? InvoiceDate => _customerInvoice.documentDate;
        public string CustomerName => _customerInvoice.customer.Name;
        public string InvoiceType =>  "K";
        /// <summary>
        /// For example, a sum of 150 becomes -150, while -150 or 0 pass through unchanged.
        /// </summary>
        public decimal? Sum => EnsureNegative(_sum);
        public int? NoDelete => null;
        public DateTime? Paid => null;
        public decimal? Total => _customerInvoice.amount;
        public decimal? InvoiceTotal => _customerInvoice.amount;
        /// <summary>
        /// The due date is formatted with the current culture, so this text depends on the
        /// machine's regional settings.
        /// </summary>
        public string DueDate => _customerInvoice.documentDueDate.ToString(CultureInfo.CurrentCulture);
        public int? Canceled => null;
        public Guid? Guid => null;

        private static decimal EnsureNegative(decimal value)
        {
            return value <= 0 ? value : -value;
        }
    }
}
