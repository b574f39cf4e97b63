using Microsoft.Extensions.Logging;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using System;
using System.Net;
using System.Text;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Handlers
{
    /// <summary>
    /// Handler that is in charge of updating the edi prices
    /// </summary>
    public class PriceUpdateHandler : IPriceUpdater
    {
        private readonly ISystemOptions _options;
        private readonly ILogger _logger;

        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="options"></param>
        /// <param name="logger"></param>
        public PriceUpdateHandler(ISystemOptions options, ILogger<PriceUpdateHandler> logger)
        {
            _options = options;
            _logger = logger;
        }

        /// <summary>
        /// Updates the prices for edi
        /// </summary>
        /// <param name="id">The edi id</param>
        /// <param name="skipArticleUnitMatch">Whether or not to skip article unit match</param>
        public void UpdateEdiPrices(int id, bool skipArticleUnitMatch)
        {
            // Build url to update edi std prices
            var sb = new StringBuilder();
            // The page name is appended directly, so SystemBaseUrl must end with "/".
            sb.Append(_options.SystemBaseUrl);
            sb.Append("edinote_priceupdate.asp");
            sb.Append(string.Format("?int_edinote={0}", id));
            sb.Append("&hash=" + _options.SystemHash);
            // The flag is sent as 0 or 1, e.g. true gives "&skipArticleUnitMatch=1".
            sb.Append(string.Format("&skipArticleUnitMatch={0}", Convert.ToInt32(skipArticleUnitMatch)));

            ExecuteRequest(id, sb.ToString());
        }

        private void ExecuteRequest(int id, string url)
        {
            // Every failure, including URL creation, is logged and swallowed. The caller is never
            // told the update failed.
            try
            {
                WebRequest req = WebRequest.Create(url);
                // 5 minutes is 300000 ms.
                req.Timeout = (int)TimeSpan.FromMinutes(5).TotalMilliseconds;
                // The body is not read. Disposing the response releases the connection.
                req.GetResponse().Dispose();
            }
            catch (System.Exception e)
            {
                // Only the part before "?" is logged, so the hash in the query never reaches the
                // log.
                var urlWithoutQuery = url.Split('?')[0];
                _logger.LogError(e, "Error on price update int_edinote {id}: {url} - {message}", id, urlWithoutQuery, e.Message);
            }
        }
    }
}
