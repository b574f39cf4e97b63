/*
 * Describes one API address and builds its absolute Uri on demand. The Uri is made from a path, an
 * optional sub-path, an optional entity Guid and query parameters for page, page size and extra
 * text. AbsoluteUri is recomputed on every read, so changing Page between reads, as the paged
 * listing in the client does, alters the next request. Static helpers return ready-made address
 * strings for document attachments and orders, built from BASE_URL or from a fixed address passed
 * through OutsideHost.Url.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Text;

namespace ZalsaLio.ExternalSync.BL.ApiClient
{
    public class Endpoint
    {
        /// <summary>
        /// Computed once when the type is initialised; the attachment helpers below append their
        /// paths to it.
        /// </summary>
        public static readonly string BASE_URL = ZalsaLio.Core.Types.OutsideHost.Url("https://apigateway.blinfo.se/bla-api/v1/sp");

        /// <summary>
        /// With defaults of 1 and 50, every built Uri carries page and rows parameters unless a
        /// caller sets these to null.
        /// </summary>
        public int? Page { get; set; } = 1;
        public int? PageSize { get; set; } = 50;
        public Endpoint(string path)
        {
            Path = path;
        }
        public Endpoint (string path,string topPath)
        {
            Path = path;
            TopPath = topPath;
        }
        public string Path { get; set; }
        public string TopPath { get; set; }
        public Guid? EntityGuid { get; set; }
        public string Querystring { get; set; }

        public Uri AbsoluteUri => BuildUri();

        public static string AttachDocumentToEntity(string entityType, int entityId, int documentId)
        {
            return $"{BASE_URL}/document/attachTo/{entityType}/{entityId}/{documentId}";
        }

        public static string UploadEntityAttachment(string entityType, int entityId)
        {
            return $"{BASE_URL}/document/attachto/{entityType}/{entityId}";
        }

        public static string UploadOrderAttachment(int entityId)
        {
            return $"{UploadEntityAttachment("order", entityId)}";
        }

        public static string CreateOrder()
        {
            return ZalsaLio.Core.Types.OutsideHost.Url("https://apigateway.blinfo.se/bla-api/v1/sp/order");
        }

        /// <summary>
        /// Throws ConfigurationErrorsException when Path is blank. Path "base/x", TopPath "y", Page
        /// 2, PageSize 50 and Querystring "a=1" give "base/x/y?page=2&amp;rows=50&amp;a=1", and a
        /// Guid adds "(guid)" after the path parts. Querystring is appended unescaped. Path must
        /// start with a scheme, or the Uri constructor rejects the result.
        /// </summary>
        private Uri BuildUri()
        {
            if (string.IsNullOrWhiteSpace(Path))
                throw new ConfigurationErrorsException("No URL set in configuration.");


            var stringBuilder = new StringBuilder();
            var parameters = new List<string>();

            stringBuilder.Append(Path);

            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                stringBuilder.Append("/").Append(TopPath);
            }

            if (EntityGuid.HasValue)
            {
                stringBuilder.Append($"({EntityGuid.Value})");
            }

            // The question mark is added only when at least one parameter follows, so with all
            // three unset the Uri ends at the path.
            if (!string.IsNullOrWhiteSpace(Querystring) || Page.HasValue || PageSize.HasValue)
            {
                stringBuilder.Append("?");
            }

            if (Page.HasValue)
            {
                parameters.Add($"page={Page}");
            }

            if (PageSize.HasValue)
            {
                parameters.Add($"rows={PageSize}");
            }

            if (!string.IsNullOrWhiteSpace(Querystring))
            {
                parameters.Add(Querystring);
            }

            var query = string.Join("&", parameters);

            stringBuilder.Append(query);

            return new Uri(stringBuilder.ToString());
        }
    }
}
