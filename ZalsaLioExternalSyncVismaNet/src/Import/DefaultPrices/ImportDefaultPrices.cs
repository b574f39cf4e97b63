/*
 * Imports Visma.net inventory items into a single default price list. Each item's price comes from
 * its applicable Base sales price when one exists, and otherwise from the item's own default
 * price. Run first registers the price list and clears its prices on resync. It then lists the
 * items modified since FetchFrom and loads all Base price rows, grouped case-insensitively by
 * inventory id. Items with relevant Base prices that were missing from that listing are fetched
 * next. BasePriceSelector then picks at most one row per item, and each item goes to the price
 * service.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using ZalsaLio.Core.Services.ImportedPrice;
using ZalsaLio.Core.Services.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Import;

namespace ZalsaLio.ExternalSync.VismaNet.Import.DefaultPrices
{
    /// <summary>
    /// Picks the Base price row that applies to an item today.
    /// </summary>
    public static class BasePriceSelector
    {
        /// <summary>
        /// These values also act as sort ranks, and lower ranks sort first; when a unit is known,
        /// rows ranked UNIT_OTHER are filtered out.
        /// </summary>
        private const int UNIT_PREFERRED = 0;
        private const int UNIT_SALES = 1;
        private const int UNIT_OTHER = 2;

        /// <summary>
        /// Returns null when no row passes the filters. The date limits are inclusive whole days,
        /// so a row that expires today still applies. A blank base currency turns the currency
        /// check off, and rows without a currency pass it either way.
        /// </summary>
        public static CustomerSalesPrice Select(IEnumerable<CustomerSalesPrice> rows,
            DateTime today, string baseCurrency, string baseUnit, string salesUnit)
        {
            var now = today.Date;
            // When the item has neither a base unit nor a sales unit, the row's unit plays no part
            // in filtering or ordering.
            var unitKnown = !IsEmpty(baseUnit) || !IsEmpty(salesUnit);

            return (rows ?? Enumerable.Empty<CustomerSalesPrice>())
                .Where(x => x != null)
                .Where(x => !x.effectiveDate.HasValue || x.effectiveDate.Value.Date <= now)
                .Where(x => !x.expirationDate.HasValue || x.expirationDate.Value.Date >= now)
                .Where(x => IsEmpty(baseCurrency) || IsEmpty(x.currency) || Same(x.currency, baseCurrency))
                .Where(x => !unitKnown || UnitRank(x.uoM, baseUnit, salesUnit) != UNIT_OTHER)

                // Qualifying unit first, break quantity next, the most recently effective
                // and then the most recently modified as the final tie-breakers.
                .OrderBy(x => unitKnown ? UnitRank(x.uoM, baseUnit, salesUnit) : UNIT_PREFERRED)
                .ThenBy(x => x.breakQty)
                .ThenByDescending(x => x.effectiveDate ?? DateTime.MinValue)
                .ThenByDescending(x => x.lastModifiedDateTime)
                .FirstOrDefault();
        }

        // A unit that is neither the base unit nor the sales unit never qualifies.
        private static int UnitRank(string unit, string baseUnit, string salesUnit)
        {
            // A row without a unit is treated like a base-unit row.
            if (IsEmpty(unit) || Same(unit, baseUnit))
                return UNIT_PREFERRED;

            return Same(unit, salesUnit) ? UNIT_SALES : UNIT_OTHER;
        }

        private static bool Same(string a, string b)
        {
            // Blank values never match, even each other; " kg " and "KG" do match.
            return !IsEmpty(a) && !IsEmpty(b) && string.Equals(a.Trim(), b.Trim(),
                StringComparison.OrdinalIgnoreCase);
        }

        private static bool IsEmpty(string value)
        {
            return string.IsNullOrWhiteSpace(value);
        }
    }

    public partial class ImportDefaultPrices : BaseExternalSync
    {
        private readonly ImportDefaultPricesConfig _config;
        private readonly IVismaNetApiClient _client;
        private readonly IImportedPriceListService _priceListService;
        private readonly IImportedPriceService _priceService;

        // More changed article numbers than this are fetched in one list request instead
        // of one request per number.
        private const int MAX_SINGLE_ITEM_REQUESTS = 20;

        /// <summary>
        /// A replaceable clock, so callers can fix which day counts as today.
        /// </summary>
        public Func<DateTime> Today { get; set; } = () => DateTime.Today;

        public ImportDefaultPrices(ImportDefaultPricesConfig config, IVismaNetApiClient client,
            IImportedPriceListService priceListService, IImportedPriceService priceService)
        {
            _config = config;
            _client = client;
            _priceListService = priceListService;
            _priceService = priceService;
        }

        public override IExternalSyncResult Run()
        {
            // The price list is imported before any price that names it.
            _priceListService.Import(new VismaDefaultPriceListModel(_config));

            // On resync, every price in the default list is deleted before the prices are imported
            // again.
            if (_config.Resync)
                _priceService.DeleteByPriceListName(new[] { VismaDefaultPriceListModel.PRICELIST_NO });

            var today = Today().Date;
            // A missing FetchFrom becomes DateTime.MinValue, which IsChanged handles without
            // subtracting a day.
            var fetchFrom = _config.FetchFrom ?? DateTime.MinValue;

            // LastModified limits this first listing to items modified since FetchFrom.
            var endpoint = new Endpoint(_config.Url, "v1/inventory") { LastModified = _config.FetchFrom };
            var items = ByInventoryNumber(_client.List<Inventory>(endpoint).Result);

            var reportError = (string) null;
            ILookup<string, CustomerSalesPrice> basePrices;
            try
            {
                basePrices = BasePrices();
            }
            catch (VismaNetApiException ex) when (IsPermanent(ex))
            {
                // Import the item defaults without Base prices instead of failing the
                // whole import.
                basePrices = Enumerable.Empty<CustomerSalesPrice>()
                    .ToLookup(x => x.inventoryId, StringComparer.OrdinalIgnoreCase);
                // The import goes on with each item's defaultPrice, and this text is reported when
                // the run completes.
                reportError = $"The Visma.net Base prices are not available " +
                              $"(customerSalesPrice, {ex.StatusCode}). The base prices come " +
                              $"from defaultPrice.";
            }

            // The currency list is only requested when at least one Base price row exists.
            var baseCurrency = basePrices.Any() ? BaseCurrency() : null;

            // Selects ids with Base prices whose items are not loaded yet: every such id when
            // AllBasePrices is set, and otherwise only ids with at least one changed row.
            var inventoryNumbers = basePrices
                .Where(rows => _config.AllBasePrices || rows.Any(row => IsChanged(row, fetchFrom, today)))
                .Select(rows => rows.Key)
                .Where(no => !items.ContainsKey(no)).ToList();

            AddItems(items, inventoryNumbers);

            // A lookup returns an empty sequence for a missing key. An item without Base rows
            // therefore gets a null basePrice, and the model falls back to DefaultPrice.
            foreach (var item in items)
            {
                var basePrice = BasePriceSelector.Select(basePrices[item.Key], today,
                    baseCurrency, item.Value.baseUnit, item.Value.salesUnit);

                _priceService.Import(new ImportDefaultPricesModel(_config, item.Value, basePrice));
            }

            // The first argument is true only when at least one item was imported.
            return Completed(items.Count > 0, options =>
            {
                if (reportError != null)
                    options.ReportError(reportError);
            });
        }

        /// <summary>
        /// Only 400, 401, 403 and 404 count as permanent; any other API error still propagates out
        /// of Run.
        /// </summary>
        private static bool IsPermanent(VismaNetApiException ex)
        {
            return ex.StatusCode == System.Net.HttpStatusCode.BadRequest ||
                ex.StatusCode == System.Net.HttpStatusCode.Unauthorized ||
                ex.StatusCode == System.Net.HttpStatusCode.Forbidden ||
                ex.StatusCode == System.Net.HttpStatusCode.NotFound;
        }

        private void AddItems(IDictionary<string, Inventory> items, IList<string> inventoryNumbers)
        {
            // For example, 25 numbers exceed the limit of 20 and are served by one full listing,
            // while 20 or fewer cost one request each.
            if (inventoryNumbers.Count > MAX_SINGLE_ITEM_REQUESTS)
            {
                // Bulk re-import: browse the stock list instead of one request per
                // article number.
                var all = ByInventoryNumber(_client.List<Inventory>(
                    new Endpoint(_config.Url, "v1/inventory")).GetAwaiter().GetResult());

                foreach (var no in inventoryNumbers)
                {
                    // Numbers absent from the full listing are skipped.
                    if (all.TryGetValue(no, out var item))
                        items[no] = item;
                }

                return;
            }

            foreach (var no in inventoryNumbers)
            {
                var item = Item(no);
                // Items that come back null are skipped.
                if (item != null)
                    items[no] = item;
            }
        }

        // Keep both lookups case-insensitive.
        private static Dictionary<string, Inventory> ByInventoryNumber(IEnumerable<Inventory> items)
        {
            // Blank numbers are dropped and keys are trimmed. Numbers that differ only in case or
            // surrounding spaces collapse to the first item.
            return (items ?? Enumerable.Empty<Inventory>())
                .Where(x => x != null && !string.IsNullOrWhiteSpace(x.inventoryNumber))
                .GroupBy(x => x.inventoryNumber.Trim(), StringComparer.OrdinalIgnoreCase)
                .ToDictionary(g => g.Key, g => g.First(), StringComparer.OrdinalIgnoreCase);
        }

        private ILookup<string, CustomerSalesPrice> BasePrices()
        {
            var endpoint = new Endpoint(_config.Url, "v1/customerSalesPrice") { PriceType = "Base" };

            // Rows with a blank inventoryId are dropped. Ids are trimmed so they match the trimmed
            // item keys.
            return (_client.List<CustomerSalesPrice>(endpoint).GetAwaiter().GetResult()
                    ?? Enumerable.Empty<CustomerSalesPrice>())
                .Where(x => x != null && !string.IsNullOrWhiteSpace(x.inventoryId))
                .ToLookup(x => x.inventoryId.Trim(), StringComparer.OrdinalIgnoreCase);
        }

        private string BaseCurrency()
        {
            try
            {
                var currencies = _client.List<Currency>(new Endpoint(_config.Url,
                    "v1/currency")).GetAwaiter().GetResult();

                // Returns null when no currency is flagged as base, which turns off the currency
                // filter in BasePriceSelector.
                return currencies?.FirstOrDefault(x => x != null && x.isBaseCurrency)?.Id;
            }
            catch (VismaNetApiException)
            {
                // Better to ignore the base currency than to fail the whole article
                // import over it.
                return null;
            }
        }

        // A price row counts as changed when it was last modified after the previous
        // load (less one day), or it starts or ends between then and today.
        public static bool IsChanged(CustomerSalesPrice row, DateTime fetchFrom, DateTime today)
        {
            // The guard keeps AddDays(-1) from going below DateTime.MinValue. For example, a
            // fetchFrom of the 10th at 08:00 gives a previous value of the 9th at 08:00, and the
            // period checks then start at midnight on the 9th.
            var previous = fetchFrom > DateTime.MinValue.AddDays(1)
                ? fetchFrom.AddDays(-1)
                : DateTime.MinValue;

            return row.lastModifiedDateTime > previous ||
                   InPeriod(row.effectiveDate, previous.Date, today) ||
                   InPeriod(row.expirationDate, previous.Date, today);
        }

        private static bool InPeriod(DateTime? date, DateTime from, DateTime to)
        {
            // Both ends are inclusive and compared as whole dates.
            return date.HasValue && date.Value.Date >= from && date.Value.Date <= to;
        }
    }
}
