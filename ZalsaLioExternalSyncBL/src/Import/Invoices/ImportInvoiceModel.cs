/*
 * Describes one project's share of an invoice fetched from the API, in the IImportedInvoiceModel
 * shape that the invoice import service takes. The integration creates one instance per project
 * found on the invoice. It passes in the parsed project segments, the project id and that
 * project's summed amount. Invoice-wide values such as number, date, customer and totals are read
 * through from the response.
 */
using ZalsaLio.Core.Services.ImportedInvoice;
using ZalsaLio.Core.Types.Extensions.String;
using ZalsaLio.Core.Types.Extensions.String.ToDateTime;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.BL.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BL.Import.Invoices
{
    public class ImportInvoiceModel : IImportedInvoiceModel
    {
        private readonly InvoiceResponse _invoice;
        private readonly ImportInvoicesConfig _config;
        private readonly IProjectSegments _segments;
        private readonly decimal _sumByProject;

        public ImportInvoiceModel(
            InvoiceResponse invoice,
            ImportInvoicesConfig config,
            IProjectSegments segments,
            string projectId,
            decimal sumByProject)
        {
            _invoice = invoice;
            _config = config;
            _segments = segments;
            _sumByProject = sumByProject;
            Project = projectId;
        }

        /// <summary>
        /// When the segments are null, all three project segment values are null.
        /// </summary>
        public int? Project0 => _segments?.Project0;

        public int? Project1 => _segments?.Project1;

        public int? Project2 => _segments?.Project2;

        public string Project { get; }

        public int? DocumentNo => _invoice.InvoiceNumber;

        public int? CompanyId => _config.CompanyId;

        public System.DateTime? InvoiceDate => _invoice.InvoiceDate.ToNullableDateTime();

        public string CustomerName => _invoice.CustomerName;

        /// <summary>
        /// The sign of the project share picks the type: a share of -20 gives K, while 150 and 0
        /// both give F.
        /// </summary>
        public string InvoiceType => Sum < 0 ? "K" : "F";

        public decimal? Sum => _sumByProject;
    
        public int? NoDelete => null;

        /// <summary>
        /// The latest payment date is used only when Paid is exactly true. False or null leave this
        /// value null.
        /// </summary>
        public System.DateTime? Paid => _invoice.Paid != true ? null : _invoice.DateOfLatestPayment.ToNullableDateTime();

        /// <summary>
        /// Total and InvoiceTotal both hold the whole invoice amount, whereas Sum holds only this
        /// project's share.
        /// </summary>
        public decimal? Total => _invoice.AmountInLocalCurrency;

        public decimal? InvoiceTotal => _invoice.AmountInLocalCurrency;

        public string DueDate => _invoice.DueDate;

        public int? Canceled => null;

        public System.Guid? Guid => null;
    }
}
