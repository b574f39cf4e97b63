/*
 * Part of ImportDefaultPrices: fetches one inventory article synchronously by blocking on the
 * async client call, turning an API 404 into null; any other exception reaches the caller.
 */
using System;
using System.Net;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    public partial class ImportDefaultPrices
    {
        /// <summary>
        /// One article by its number (v1/inventory/{number}); null when Visma.net has none.
        /// </summary>
        private Inventory Item(string inventoryNumber)
        {
            try
            {
                // The number is escaped so a '/' or space in it stays inside one path segment
                // instead of changing the route.
                return _client.Get<Inventory>(new Endpoint(_config.Url, "v1/inventory/" + Uri.EscapeDataString(inventoryNumber))).GetAwaiter().GetResult();
            }
            catch (VismaNetApiException ex) when (ex.StatusCode == HttpStatusCode.NotFound)
            {
                return null;
            }
        }
    }
}
