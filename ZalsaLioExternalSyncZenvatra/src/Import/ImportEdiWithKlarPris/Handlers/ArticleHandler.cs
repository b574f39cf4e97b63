/*
 * Imports the lines of one EDI note as articles. A category is first chosen from the category
 * table by wholesaler id and supplier-name prefix, and without one nothing is imported. Each
 * line's article number is then looked up through IKlarPrisApi, blocking on the async call. An
 * exact hit is mapped to an ImportArticleModel, priced from the wholesaler's price item, and
 * handed to the article service. Lines without a hit are logged and skipped, and they make the
 * overall result false.
 */
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Services.Article;
using ZalsaLio.ExternalSync.Zenvatra.Interfaces;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient;
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Zenvatra.Import.ImportEdiWithKlarPris.Handlers
{
    public class ArticleHandler : IArticleHandler
    {
        private readonly IKlarPrisApi _klarPrisApi;
        private readonly IMelroroArticleService _articleService;
        private readonly IEdiWithArticleImportConfig _syncConfig;
        private readonly ILogger<ImportEdiWithKlarPrisSync> _logger;

        public const string DEFAULTSUPPLIERNAME = "priweb";

        public ArticleHandler(IKlarPrisApi klarPrisApi, 
            IMelroroArticleService articleService,
            IEdiWithArticleImportConfig syncConfig, 
            ILogger<ImportEdiWithKlarPrisSync> logger)
        {
            _klarPrisApi = klarPrisApi;
            _articleService = articleService;
            _syncConfig = syncConfig;
            _logger = logger;
        }

        /// <summary>
        /// Returns false when no category matches or when any line's product is missing; the lines
        /// that do find a product are still passed to the article service.
        /// </summary>
        public bool ImportOrUpdateArticle(EdiNoteDto edi, CustomerWholeSaler customerWholeSaler, Dictionary<string, Dictionary<string, int?>> categories, string file)
        {
            var category = ValidateArticleCategory(edi, customerWholeSaler, categories);

            if (category == null)
            {
                _logger.LogWarning(
                    "ImportEdiWithKlarPrisSync: Could not import articles. No match for both wholsesaler id and supplier name for article category. File: {file}",
                    file);

                return false;
            }

            var savedAll = true;

            // An empty Lines collection imports nothing and returns true.
            foreach (var line in edi.Lines)
            {
                var product = GetProduct(line);

                if (product == null)
                {
                    _logger.LogWarning(
                        "ImportEdiWithKlarPrisSync: Did not receive product for articleNo {articleNo}, file: {file}",
                        line.ArticleNo, file);
                    savedAll = false;
                    continue;
                }

                var apiArticle = MappProductToMelroroArticle(product, edi, customerWholeSaler.Id, category.Value);
                
                _articleService.ImportArticleWithParameterIdentification(apiArticle);
            }

            return savedAll;
        }

        /// <summary>
        /// Returns the first non-null category, in dictionary enumeration order, whose key prefix
        /// matches the supplier name; null means the wholesaler is absent or nothing matched.
        /// </summary>
        public int? ValidateArticleCategory(EdiNoteDto edi, CustomerWholeSaler customerWholeSaler, Dictionary<string, Dictionary<string, int?>> categories)
        {
            if(!categories.ContainsKey(customerWholeSaler.Id.ToString()))
            {
                _logger.LogError("Could not import article. Could not set article category for supplier {wholesaler}. Check category parameters", customerWholeSaler.Name);
                return null;
            }

            foreach (var item in categories[customerWholeSaler.Id.ToString()])
            {
                // Only the first four characters of a key are compared, ignoring case. For
                // example, key "Abcdef" matches supplier "ABCD Ltd". A shorter key is compared
                // whole, e.g. "VVS" matches supplier "VVS-huset".
                var substring = item.Key.Substring(0, Math.Min(4, item.Key.Length));

                // A key whose value is null is skipped, and the search moves on to the next key.
                if (edi.SupplierName.ToLower().StartsWith(substring.ToLower()) && item.Value != null)
                {
                    return item.Value;
                }
            }

            return null;
        } 

        private Product GetProduct(EdiNoteLineDto ediLine)
        {
            // A new endpoint is built for each line, so paging, wholesaler and account filters
            // stay unset and only the search text is added.
            Endpoint endpoint = new Endpoint(_syncConfig.KlarPrisUrl, Paths.PRODUCTSEARCH, _syncConfig.KlarPrisApiKey, _syncConfig.KlarPrisToken);
            endpoint.SearchText = ediLine.ArticleNo.Trim();

            // Blocks the calling thread until the HTTP call finishes, and a KlarPrisApiException
            // propagates out of ImportOrUpdateArticle.
            var result = _klarPrisApi.SearchProducts(endpoint).GetAwaiter().GetResult().ToList();

            // Only a hit whose Number equals the trimmed article number searched for (ordinal, case-sensitive)
            // is used. Other search hits are ignored.
            return result.FirstOrDefault(x => x.Number == ediLine.ArticleNo.Trim());
        }

        private IImportMelroroArticleModel MappProductToMelroroArticle(Product product, EdiNoteDto edi, int wholeSalerId, int category)
        {
            // Picks the first price item for this note's wholesaler; product.Prices must not be
            // null here.
            var priceItem = product.Prices.FirstOrDefault(p => p.WholesalerId == wholeSalerId);

            if (priceItem == null)
            {
                _logger.LogWarning($"Could not get price item for wholesaler '{ wholeSalerId }' from product, Product number: { product.Number }");
            }

            // Without a price item both prices fall back to 0 and the unit to "ST". With one,
            // ListPrice becomes Price and the client Price becomes PriceBuy: list 120 and client
            // 95 give Price 120 and PriceBuy 95.
            return new ImportArticleModel(_syncConfig, product)
            {
                ArticleCategory = category,
                SupplierNo = edi.SupplierNumber,
                Price = priceItem?.ListPrice ?? 0.0M,
                PriceBuy = priceItem?.Price ?? 0.0M,
                UnitName = priceItem?.Unit ?? "ST"
            };
        }
    }


}
