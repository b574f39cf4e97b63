/*
 * Reads two fixed-width text files named by the config, an article file and a discount file. It
 * produces one EdiArticle per valid article row, carrying both a gross price and a discounted
 * purchase price. The public TryParse first checks that both files exist, then detects each file's
 * encoding and reads it before calling the private overload. Discounts are parsed first into a
 * DiscountCalculator keyed by code. Each 81-character article row is then sliced at fixed offsets,
 * and its discount code is used to compute PriceBuy. Numbers are parsed with Swedish culture and
 * scaled down by 100.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Abstractions;
using System.Linq;
using System.Text.RegularExpressions;
using ZalsaLio.ExternalSync.Edi.Shared;
using ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice;
using ZalsaLio.Core.SharedKernel.File;
using ZalsaLio.Core.Types.Extensions.String.ToDecimal;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice
{
    public class ElkedjanArticlePriceParser : IArticlePriceParser
    {
        private readonly IElkedjanArticlePriceImportConfig _config;
        private readonly IFileSystem _fileSystem;

        public ElkedjanArticlePriceParser(IElkedjanArticlePriceImportConfig config, IFileSystem fileSystem)
        {
            _config = config;
            _fileSystem = fileSystem;
        }

        public bool TryParse(out IEnumerable<EdiArticle> articles)
        {
            // A missing file throws FileNotFoundException instead of returning false.
            if (!_fileSystem.File.Exists(_config.ArticleFile))
            {
                throw new System.IO.FileNotFoundException("File not found: " + _config.ArticleFile);
            }

            if (!_fileSystem.File.Exists(_config.DiscountFile))
            {
                throw new System.IO.FileNotFoundException("File not found: " + _config.DiscountFile);
            }

            var articleEncoding = _fileSystem.DetectFileEncoding(_config.ArticleFile);
            var articleInput = _fileSystem.File.ReadAllText(_config.ArticleFile, articleEncoding);

            var discountEncoding = _fileSystem.DetectFileEncoding(_config.DiscountFile);
            var discountInput = _fileSystem.File.ReadAllText(_config.DiscountFile, discountEncoding);

            return TryParse(articleInput, discountInput, out articles);
        }

        private bool TryParse(string articleInput, string discountInput, out IEnumerable<EdiArticle> articles)
        {
            articles = null;
            // Empty article text returns false with articles null. Otherwise the sequence is
            // materialized with ToList, so every line is parsed here. False also means no line had
            // the required length.
            if (string.IsNullOrEmpty(articleInput))
                return false;

            articles = ParseArticles(articleInput, discountInput).ToList();

            return articles.Any();
        }

        private IEnumerable<EdiArticle> ParseArticles(string articleInput, string discountInput = null)
        {
            if (string.IsNullOrEmpty(articleInput))
                yield break;

            // Get article discounts from thate discount file
            var discounts = ParseDiscounts(discountInput);

            // Parse the article file
            var lines = Regex.Split(articleInput, "\r\n|\n|\r");

            foreach (var line in lines)
            {
                // Only lines of exactly 81 characters are data rows; any other length, including
                // blank lines, is skipped without a warning.
                if (line.Length != 81)
                    continue;

                // Characters 51 to 58 hold the gross price in hundredths, so "00012550" becomes
                // 12550 / 100 = 125.50. Blank or unparsable text gives 0.
                var grossPrice = line.Substring(51, 8).Trim().ToNullableDecimal(CultureInfo).GetValueOrDefault() / 100M;
                // The trimmed four-character code at 38 to 41 is both stored on the article and
                // used to look up the discount.
                var discountCode = line.Substring(38, 4).Trim();

                yield return new EdiArticle
                {
                    // 0 - 8
                    ArticleNo = line.Substring(0, 8).Trim(),
                    // 8 - 38
                    Name = line.Substring(8, 30).Trim(),
                    // 42 - 45
                    Unit = line.Substring(42, 3).Trim(),
                    // 67 - 80
                    Ean = line.Substring(67, 13).Trim(),
                    // 38 - 42
                    DiscountCode = discountCode,
                    Price = grossPrice,
                    PriceBuy = discounts.GetPriceBuy(discountCode, grossPrice)
                };
            }
        }

        /// <summary>
        /// Builds the code-to-discount lookup. Empty input yields an empty calculator, so PriceBuy
        /// is then computed with no discounts added.
        /// </summary>
        private DiscountCalculator ParseDiscounts(string discountInput)
        {
            var calculator = new DiscountCalculator();

            if (string.IsNullOrEmpty(discountInput))
                return calculator;

            // This file is split on Environment.NewLine, while the article file accepts CR, LF or
            // CRLF.
            var lines = Regex.Split(discountInput, Environment.NewLine);

            foreach (var line in lines)
            {
                // Reading two characters at offset 13 needs at least 15 characters; shorter lines
                // are skipped.
                if (line.Length < 16)
                    continue;

                // The code is the first four characters, untrimmed. The discount is the two-digit
                // percentage at 13 to 14, so "25" becomes 0.25, and a blank or non-numeric field
                // becomes 0.
                var code = line.Substring(0, 4);
                var discountStr = line.Substring(13, 2);

                decimal discount;
                {
                    var discountStrTrimmed = discountStr
                        .Trim()
                        .ToNullableDecimal(CultureInfo);
                    discount = discountStrTrimmed.GetValueOrDefault() / 100M;
                }

                calculator.Add(code, discount);
            }

            return calculator;
        }

        /// <summary>
        /// useUserOverride is false, so local user settings for Swedish formatting do not change
        /// how numbers parse.
        /// </summary>
        private static readonly CultureInfo CultureInfo = new CultureInfo("sv-SE", false); // Swedish locale
    }
}
