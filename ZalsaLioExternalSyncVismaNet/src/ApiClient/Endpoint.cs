/*
 * Builds absolute request URIs from a base path, a resource path and optional filters. Static
 * factories fix the resource path for customer and supplier invoices, and callers set the nullable
 * filter properties before reading AbsoluteUri. Each read of AbsoluteUri rebuilds the URI from the
 * current property values, so a caller can change PageNumber between requests and reuse the same
 * object.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient
{
    public class Endpoint
    {
        /// <summary>
        /// Percent-encoded '&gt;' sent as lastModifiedDateTimeCondition, so the filter asks for
        /// records modified after LastModified.
        /// </summary>
        const string GREATER_THAN = "%3E";

        public static Endpoint ExportCustomerInvoice(string basePath)
            => new Endpoint(basePath, $"v2/customerinvoice");

        public static Endpoint ExportCustomerInvoiceAttachment(string basePath, string customerInvoiceNumber) 
            => new Endpoint(basePath, $"v1/customerinvoice/{customerInvoiceNumber}/attachment");

        /// <summary>
        /// Get, update and delete build the same URI; which action happens depends on the HTTP
        /// method the caller sends.
        /// </summary>
        public static Endpoint GetSupplierInvoice(string basePath, string documentType, string supplierInvoiceNumber) => new Endpoint(basePath, $"v1/supplierinvoice/{documentType}/{supplierInvoiceNumber}");

        public static Endpoint UpdateSupplierInvoice(string basePath, string documentType, string supplierInvoiceNumber) => new Endpoint(basePath, $"v1/supplierinvoice/{documentType}/{supplierInvoiceNumber}");

        public static Endpoint DeleteSupplierInvoice(string basePath, string documentType, string supplierInvoiceNumber) => new Endpoint(basePath, $"v1/supplierinvoice/{documentType}/{supplierInvoiceNumber}");

        /// <summary>
        /// Release keeps TopPath at the collection and sets DocumentType and SupplierInvoiceNumber,
        /// which BuildUri turns into a trailing /{type}/{number}/action/release.
        /// </summary>
        public static Endpoint ReleaseSupplierInvoice(string basePath, string documentType,
            string supplierInvoiceNumber) => new Endpoint(basePath, "v1/supplierinvoice")
            {
                SupplierInvoiceNumber = supplierInvoiceNumber,
                DocumentType = documentType
            };

        /// <summary>
        /// path is the base address and must be non-blank; a blank topPath adds nothing to the URI.
        /// </summary>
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
        /// Recomputed on every read, so it reflects property changes made since the last read, and
        /// it throws whenever BuildUri does.
        /// </summary>
        public Uri AbsoluteUri
        {
            get { return BuildUri(); }
        }

        /// <summary>
        /// Joins Path, TopPath, an optional segment and the release suffix with '/', then appends
        /// the set filters as a query string; Path {base}, TopPath v1/supplierinvoice, DocumentType
        /// Bill and number 42 give {base}/v1/supplierinvoice/Bill/42/action/release.
        /// </summary>
        private Uri BuildUri()
        {
            if (string.IsNullOrWhiteSpace(Path))
            {
                throw new ConfigurationErrorsException("No URL set in configuration.");
            }

            StringBuilder sb = new StringBuilder();
            List<string> parameters = new List<string>();

            sb.Append(Path);

            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                sb.Append("/").Append(TopPath);
            }

            // SegmentId is written with a trailing slash, so TopPath v1/x and SegmentId 7 give
            // {base}/v1/x/7/ before any query.
            if (SegmentId != null)
            {
                sb.Append("/").Append(SegmentId).Append("/");
            }

            // The release suffix needs both values; with only one set, neither is added.
            if (!string.IsNullOrWhiteSpace(DocumentType) && !string.IsNullOrWhiteSpace(SupplierInvoiceNumber))
            {
                sb.Append("/").Append(DocumentType).Append("/").Append(SupplierInvoiceNumber).Append("/").Append("action")
                    .Append("/").Append("release");
            }

            if (PageNumber.HasValue)
            {
                parameters.Add(string.Format("pageNumber={0}", PageNumber));
            }

            if (PageSize.HasValue)
            {
                parameters.Add(string.Format("pageSize={0}", PageSize));
            }

            // One entry carries two parameters joined by '&': the timestamp to the second, with no
            // time zone, and the greater-than condition.
            if (LastModified.HasValue)
            {
                parameters.Add(string.Format(
                    "lastModifiedDateTime={0:yyyy-MM-ddTHH:mm:ss}&lastModifiedDateTimeCondition={1}", LastModified,
                    GREATER_THAN));
            }

            // Only year and month are sent, so any day in a month gives the same six-digit
            // periodId.
            if (FinancialPeriod.HasValue)
            {
                parameters.Add(
                    $"periodId={FinancialPeriod.Value:yyyyMM}");
            }

            // CorporateId is added whenever it is non-null, even when empty, unlike PriceType,
            // which must be non-blank.
            if (CorporateId != null)
            {
                parameters.Add($"corporateId=" + CorporateId);
            }

            if (!string.IsNullOrWhiteSpace(PriceType))
            {
                parameters.Add("priceType=" + PriceType);
            }

            // Released and Active add a filter only when true; false and null both leave it out.
            if (Released == true)
            {
                parameters.Add("released=1");
            }

            if (Active == true)
            {
                parameters.Add("status=active");
            }

            // With PageNumber 2 and PageSize 100 the query is ?pageNumber=2&pageSize=100; with no
            // filters set no '?' is added.
            var queryString = string.Join("&", parameters);
            if (parameters.Any())
            {
                sb.Append("?").Append(queryString);
            }

            // Uri(string) throws UriFormatException for text that is not an absolute URI, so Path
            // must include scheme and host.
            return new Uri(sb.ToString());
        }
    }
}
