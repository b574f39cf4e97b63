/*
 * Builds an absolute request URI from a required base Path plus optional path segments and query
 * parameters. AbsoluteUri rebuilds it from the current property values on every read, with nothing
 * cached.
 */
using System;
using System.Configuration;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public class Endpoint
    {
        public Endpoint(string path, string topPath)
        {
            Path = path;
            TopPath = topPath;
        }
                
        public string Path { get; set; }
        public string TopPath { get; set; }
        public int? PageNumber { get; set; }
        public int? PageSize { get; set; }
        public int? SegmentId { get; set; }
        public string SupplierInvoiceNumber { get; set; }
        public string DocumentType { get; set; }
        public string CorporateId { get; set; }
        public DateTime? LastModified { get; set; }
        public DateTime? FinancialPeriod { get; set; }
        public string PriceType { get; set; }
        public bool? Released { get; set; }
        public bool? Active { get; set; }

        /// <summary>
        /// Percent-encoded '&gt;' sent as lastModifiedDateTimeCondition, so the filter reads as
        /// later than LastModified.
        /// </summary>
        const string GREATER_THAN = "%3E";

        public Uri AbsoluteUri
        {
            get
            {
                return BuildUri();
            }
        }

        private Uri BuildUri()
        {
            // A null or whitespace Path fails here, before anything is built.
            if (string.IsNullOrWhiteSpace(Path))
                throw new ConfigurationErrorsException("No URL set in configuration.");

            var url = new StringBuilder();
            var parameters = new System.Collections.Generic.List<string>();

            url.Append(Path);

            if (!string.IsNullOrWhiteSpace(TopPath))
                url.Append("/").Append(TopPath);

            // The trailing slash is included: Path base, TopPath items and SegmentId 5 give
            // base/items/5/.
            if (SegmentId != null)
                url.Append("/").Append(SegmentId).Append("/");

            // Both values are needed; if either is missing, the whole
            // /{DocumentType}/{SupplierInvoiceNumber}/action/release suffix is skipped.
            if (!string.IsNullOrWhiteSpace(DocumentType) && !string.IsNullOrWhiteSpace(SupplierInvoiceNumber))
                url.Append("/").Append(DocumentType).Append("/").Append(SupplierInvoiceNumber).Append("/").Append("action").Append("/").Append("release");

            if (PageNumber != null)
                parameters.Add(string.Format("pageNumber={0}", PageNumber));

            if (PageSize != null)
                parameters.Add(string.Format("pageSize={0}", PageSize));

            // Adds two parameters at once: the timestamp to the second with no offset, and the
            // condition.
            if (LastModified != null)
                parameters.Add(string.Format("lastModifiedDateTime={0:yyyy-MM-ddTHH:mm:ss}&lastModifiedDateTimeCondition={1}", LastModified, GREATER_THAN));

            // Only the year and two-digit month are sent, with no separator; the day and time are
            // dropped.
            if (FinancialPeriod != null)
                parameters.Add(string.Format("periodId={0:yyyyMM}", FinancialPeriod.Value));

            // Checked for null only, so an empty CorporateId still adds corporateId= with no
            // value.
            if (CorporateId != null)
                parameters.Add("corporateId=" + CorporateId);

            if (!string.IsNullOrWhiteSpace(PriceType))
                parameters.Add("priceType=" + PriceType);

            // False and null are treated alike: the parameter is omitted.
            if (Released == true)
                parameters.Add("released=1");

            if (Active == true)
                parameters.Add("status=active");

            var queryString = string.Join("&", parameters);

            // The ? is appended only when at least one parameter exists.
            if (parameters.Any())
                url.Append("?").Append(queryString);

            return new Uri(url.ToString());
        }
    }
}
